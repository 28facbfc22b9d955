' Implements the data access interface for Oracle through System.Data.OracleClient. It turns
' entity DataSets and query objects into SQL, using a shared clsOracleMake builder, and runs that
' SQL on one lazily created connection per instance. Table structure comes from zdDDClassInfo
' rows, which GetClassInfoDataByTableName reads on its own short-lived connection for each call
' and passes to the builder along with the where object. Each public operation opens the
' connection with BeginConnection, attaches v_Trans when a transaction is active, and ends in
' CheckConnectionClose, which closes the connection only when no transaction is open. Calls that
' must share one transaction go between BeginTrans and CommitTrans or RollbackTrans.
Option Compare Text
Imports System.Data.OracleClient
Imports ZALRAVEX.Query
Friend Class clsOracleDAL
    Implements IDisposable, iDAL
#Region " Define "
    ''' <summary>
    ''' Run through ExecuteScalar in GetDBTime, so the time comes from the database server's clock
    ''' and not from the client.
    ''' </summary>
    Private Const SQL_DATETIME As String = "select SysDate from dual"
    ''' <summary>
    ''' Used by GetAdapter when both the class and the table name are empty, so every metadata row
    ''' is loaded with no filter.
    ''' </summary>
    Private Const SQL_SELECT_DDCLASSINFO As String = "Select * from zdDDClassInfo"
    '查询单值的时候，返回数值的参数名
    Private Const PARA_CURSOR_NAME As String = "Cur_Return"
#End Region
#Region " Private Variable "
    ''' <summary>
    ''' Shared by the load, insert, update and delete methods. Its table mappings and its Select,
    ''' Insert, Update and Delete commands stay set between calls, which is why the load methods
    ''' clear the mappings before each fill.
    ''' </summary>
    Private v_Adapter As New OracleClient.OracleDataAdapter
    ''' <summary>
    ''' Non-Nothing only between BeginTrans and CommitTrans or RollbackTrans. While it is set, every
    ''' command joins the transaction and CheckConnectionClose leaves the connection open.
    ''' </summary>
    Private v_Trans As OracleClient.OracleTransaction
    ''' <summary>
    ''' One builder shared by all instances, created on the first read of DBMake and reused after
    ''' that.
    ''' </summary>
    Private Shared _DBMake As clsOracleMake
    ''' <summary>
    ''' Shared fallback used by every instance whose own connection string is empty.
    ''' </summary>
    Private Shared _DefaultConnectionStr As String
    Private _ConnectionStr As String
    ''' <summary>
    ''' Built from ConnectionStr on the first read of Connection and reused for every later command
    ''' of this instance.
    ''' </summary>
    Private v_Connection As OracleClient.OracleConnection
    Private Shared ReadOnly Property DBMake() As clsOracleMake
        Get
            If _DBMake Is Nothing Then
                _DBMake = New clsOracleMake
            End If
            Return _DBMake
        End Get
    End Property
    ''' <summary>
    ''' 默认数据库联接
    ''' </summary>
    Friend Shared Property DefaultConnectionStr() As String
        Get
            Return _DefaultConnectionStr
        End Get
        Set(ByVal Value As String)
            _DefaultConnectionStr = Value
        End Set
    End Property
    ''' <summary>
    ''' 数据库联接
    ''' </summary>
    Public Property ConnectionStr() As String Implements iDAL.ConnectionStr
        Get
            ' Under Option Compare Text an unset (Nothing) string also equals "", so both cases
            ' fall back to the shared default.
            If _ConnectionStr = "" Then
                Return DefaultConnectionStr
            Else
                Return _ConnectionStr
            End If
        End Get
        Set(ByVal Value As String)
            _ConnectionStr = Value
        End Set
    End Property
    Public Property Connection() As IDbConnection Implements iDAL.Connection
        Get
            ' The connection string is read only when the connection is created. Changing
            ' ConnectionStr later has no effect on an existing connection unless Connection is
            ' replaced.
            If v_Connection Is Nothing Then
                v_Connection = New OracleClient.OracleConnection(ConnectionStr)
            End If
            Return v_Connection
        End Get
        Set(ByVal value As IDbConnection)
            ' The cast throws InvalidCastException for a non-Oracle connection. Assigning Nothing
            ' makes the next read build a fresh connection from ConnectionStr.
            v_Connection = CType(value, OracleClient.OracleConnection)
        End Set
    End Property
#End Region
#Region " Public Function"
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' With False nothing is released; every object held here is managed.
        If Not disposing Then
            Exit Sub
        End If
        ' Only closes the connection; a pending v_Trans is neither committed nor rolled back here.
        CloseConnection()
        If Not v_Adapter Is Nothing Then
            If Not v_Adapter.SelectCommand Is Nothing Then
                If Not Connection Is Nothing Then
                    Connection.Close()
                    Connection = Nothing
                End If
                v_Adapter.SelectCommand.Dispose()
            End If
            v_Adapter.Dispose()
            ' After this the shared adapter is gone, so the load and save methods that use
            ' v_Adapter cannot run on a disposed instance.
            v_Adapter = Nothing
        End If
    End Sub
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Runs caller-supplied SQL text with its parameters and fills p_Data. It returns the command
    ''' text after @ markers have become : markers. The caller's p_DataPara is changed in place.
    ''' </summary>
    Public Function ExecSQL(ByVal p_DataPara As clsParaPackage, ByVal p_Data As DataSet) As String Implements iDAL.ExecSQL
        Dim strSQL As String = ""
        Try
            Try
                '参数格式化,主要是用:代替@
                FormatParaPackage(p_DataPara)
                strSQL = p_DataPara.CommandText
                If Not p_DataPara.ParaList Is Nothing Then
                    For I As Integer = 0 To p_DataPara.ParaList.Length - 1
                        Dim ParaName As String = p_DataPara.ParaList(I).Name
                        Dim NewParaName As String = ParaName.Replace("@", ":")
                        p_DataPara.CommandText = p_DataPara.CommandText.Replace(ParaName, NewParaName)
                    Next
                End If
                ' A new adapter is created for each call, so this method leaves v_Adapter's
                ' mappings and commands unchanged.
                Dim tSelectAdapter As New OracleClient.OracleDataAdapter(p_DataPara.CommandText, CType(Connection, OracleClient.OracleConnection))
                With tSelectAdapter
                    .SelectCommand.CommandType = CommandType.Text
                    '别名
                    If Not p_DataPara.Mapping Is Nothing Then
                        ' Result sets are mapped in order: the first goes to Mapping(0) through
                        ' "Table" and the second to Mapping(1) through "Table1". For example,
                        ' Mapping {"A","B"} fills tables A and B. Without Mapping, Fill uses the
                        ' default names Table, Table1.
                        For I As Integer = 0 To (p_DataPara.Mapping.Count - 1)
                            If I = 0 Then
                                .TableMappings.Add("Table", p_DataPara.Mapping.Item(I))
                            Else
                                .TableMappings.Add("Table" & I.ToString(), p_DataPara.Mapping.Item(I))
                            End If
                        Next
                    End If

                    '参数
                    If Not p_DataPara.ParaList Is Nothing Then
                        Dim paraSelect As OracleParameter
                        For I As Integer = 0 To p_DataPara.ParaList.Length - 1
                            paraSelect = GetParameter(p_DataPara.ParaList(I))
                            .SelectCommand.Parameters.Add(paraSelect)
                        Next
                    End If

                    BeginConnection()
                    If Not v_Trans Is Nothing Then
                        ' The command joins the open transaction so its reads see that
                        ' transaction's uncommitted changes.
                        .SelectCommand.Transaction = v_Trans
                    End If

                    .Fill(p_Data)
                    .SelectCommand.Dispose()
                End With
                Return strSQL
            Catch ex As Exception
                ' The message starts with the SQL so the failing statement is visible. The caller
                ' gets a plain Exception; the original exception object is not attached.
                Throw New Exception(strSQL & vbCrLf & ex.Message)
            End Try
        Finally
            ' Closes the connection only outside a transaction, so a caller between BeginTrans and
            ' CommitTrans keeps the same open connection.
            CheckConnectionClose()
        End Try
    End Function
    ''' <summary>
    ''' Same parameter handling as ExecSQL, but the statement runs without reading rows. The
    ''' affected-row count from ExecuteNonQuery is discarded, and only the formatted SQL text is
    ''' returned.
    ''' </summary>
    Public Function ExecSQLNonQuery(ByVal p_DataPara As clsParaPackage) As String Implements iDAL.ExecSQLNonQuery
        Dim strSQL As String = ""
        Try
            Try
                FormatParaPackage(p_DataPara)
                strSQL = p_DataPara.CommandText
                Dim tSelectCommand As New OracleClient.OracleCommand(p_DataPara.CommandText, CType(Connection, OracleClient.OracleConnection))
                With tSelectCommand
                    .CommandType = CommandType.Text
                    '参数
                    If Not p_DataPara.ParaList Is Nothing Then
                        Dim paraSelect As OracleParameter
                        For I As Integer = 0 To p_DataPara.ParaList.Length - 1
                            paraSelect = GetParameter(p_DataPara.ParaList(I))
                            .Parameters.Add(paraSelect)
                        Next
                    End If
                    BeginConnection()
                    If Not v_Trans Is Nothing Then
                        .Transaction = v_Trans
                    End If
                    .ExecuteNonQuery()
                End With
                Return strSQL
            Catch ex As Exception
                Throw New Exception(strSQL & vbCrLf & ex.Message)
            End Try
        Finally
            CheckConnectionClose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the database server's current time.
    ''' </summary>
    Public Function GetDBTime() As Date Implements iDAL.GetDBTime
        Dim ReturnTime As Date
        Try
            Try
                Dim tDbTimeCommand As New OracleClient.OracleCommand(SQL_DATETIME, CType(Connection, OracleClient.OracleConnection))
                With tDbTimeCommand
                    .CommandType = CommandType.Text
                    BeginConnection()
                    If Not v_Trans Is Nothing Then
                        .Transaction = v_Trans
                    End If

                    ReturnTime = CDate(.ExecuteScalar())
                End With
            Catch ex As Exception
                ' Any failure, including a failure to connect, is swallowed here, and the caller
                ' receives the default Date value.
                ReturnTime = Nothing
            End Try
        Finally
            CheckConnectionClose()
        End Try
        Return ReturnTime
    End Function



    ''' <summary>
    ''' Builds the normal select for the table, swaps its column list for Count(*), and stores the
    ''' count as text in p_ReturnData.ReturnValue. The return value is the count SQL.
    ''' </summary>
    Public Function GetRowCount(ByVal p_Where As clsWhere, ByVal p_ReturnData As clsData, Optional ByVal p_TableName As String = "") As String Implements iDAL.GetRowCount
        Dim strSQL As String = ""
        Try
            Try
                Dim tTableName As String
                If p_ReturnData Is Nothing Then Throw New Exception("查询数据出错：接收实体没有实例化")
                ' A missing where object is replaced by a new clsWhere(True), so the builder
                ' always receives an object.
                If p_Where Is Nothing Then p_Where = New clsWhere(True)
                If p_TableName = "" Then
                    tTableName = GetTableName(p_ReturnData, p_Where)
                    If tTableName = "" Then Throw New Exception("查询数据出错：在clsWhere实体和接收实体里都找不到查询的表名")
                Else
                    tTableName = p_TableName
                End If
                strSQL = DBMake.FunMakeSelect(GetClassInfoDataByTableName(p_ReturnData, tTableName, True), p_Where, p_ReturnData)
                ' Example: "Select A, B from T where X = 1" gives " from T where X = 1" from this
                ' index, and then "Select Count(*)  from T where X = 1". ToUpper makes the search
                ' case-insensitive. If " FROM" is absent, IndexOf returns -1 and Substring throws,
                ' which the Catch rewraps.
                Dim Index As Integer = strSQL.ToUpper.IndexOf(" FROM")
                strSQL = "Select Count(*) " & strSQL.Substring(Index)
                Dim tSelectCommand As New OracleClient.OracleCommand(strSQL, CType(Connection, OracleClient.OracleConnection))
                With tSelectCommand
                    .CommandType = CommandType.Text
                    BeginConnection()
                    If Not v_Trans Is Nothing Then
                        .Transaction = v_Trans
                    End If

                    ' ExecuteScalar returns the single count value, stored as text such as "42".
                    p_ReturnData.ReturnValue = .ExecuteScalar().ToString
                End With
            Catch ex As Exception
                Throw New Exception(strSQL & vbCrLf & ex.Message)
            End Try
        Finally
            CheckConnectionClose()
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Loads every zdDDClassInfo row on its own connection, which is opened and closed here. The
    ''' instance connection and any active transaction are not involved.
    ''' </summary>
    Public Function LoadDDClassInfoData() As ZALRAVEX.DD.clsDDClassInfoData Implements iDAL.LoadDDClassInfoData
        Dim ta As OracleClient.OracleDataAdapter = Nothing
        Dim tConnection As OracleClient.OracleConnection = Nothing
        Try
            Dim tDDClassInfoData As New ZALRAVEX.DD.clsDDClassInfoData(True)
            tConnection = New OracleClient.OracleConnection(ConnectionStr)
            ta = GetAdapter("", "", True)
            ta.SelectCommand.Connection = tConnection
            tConnection.Open()
            ta.Fill(tDDClassInfoData)
            ta.SelectCommand.Dispose()
            If Not tConnection Is Nothing Then
                tConnection.Close()
            End If

            Return tDDClassInfoData
        Catch ex As Exception
            Throw ex
        Finally
            ' Closing at this point covers the failure path; on success the connection was already
            ' closed above, so the state check avoids a second close.
            If Not tConnection Is Nothing Then
                If tConnection.State = ConnectionState.Open Then
                    tConnection.Close()
                End If
            End If
            If Not ta Is Nothing Then
                ta.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' The name of the table being read is p_TableName, or when it is empty comes from GetTableName.
    ''' p_Data must already contain a table named by MappingName, which defaults to that table name.
    ''' </summary>
    Public Function LoadData(ByVal p_Where As clsWhere, ByVal p_Data As clsData, Optional ByVal p_TableName As String = "") As String Implements iDAL.LoadData
        Dim strSQL As String = ""
        Try
            Try
                If p_Data Is Nothing Then Throw New Exception("查询数据出错：接收实体没有实例化")
                Dim tTableName As String = p_TableName
                If tTableName = "" Then tTableName = GetTableName(p_Data, p_Where)
                If tTableName = "" Then Throw New Exception("查询数据出错：在clsWhere实体和接收实体里都找不到查询的表名")
                ' The default where object is created only after the table name is resolved. Its
                ' MappingName then defaults to that name.
                If p_Where Is Nothing Then p_Where = New clsWhere(True)
                If p_Where.MappingName = "" Then p_Where.MappingName = tTableName
                strSQL = DBMake.FunMakeSelect(GetClassInfoDataByTableName(p_Data, tTableName, True, True), p_Where, p_Data)
                ' Clearing first makes the fill replace the table's previous rows. If p_Data has
                ' no table named MappingName, Tables returns Nothing and this line fails.
                p_Data.Tables(p_Where.MappingName).Rows.Clear()
                With v_Adapter
                    ' Mappings are cleared because v_Adapter is shared. The single result set
                    ' "Table" is then directed into the MappingName table.
                    .TableMappings.Clear()
                    .TableMappings.Add("Table", p_Where.MappingName)
                    .SelectCommand = New OracleClient.OracleCommand(strSQL, CType(Connection, OracleClient.OracleConnection))

                    BeginConnection()
                    If Not v_Trans Is Nothing Then
                        .SelectCommand.Transaction = v_Trans
                    End If

                    .Fill(p_Data)
                    .SelectCommand.Dispose()
                End With
            Catch ex As Exception
                Throw New Exception(strSQL & vbCrLf & ex.Message)
            End Try
        Finally
            CheckConnectionClose()
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Works like LoadData but selects only the main table's own fields. Metadata rows that name a
    ''' LinkTableName are removed before the select is built.
    ''' </summary>
    Public Function LoadDataSimpleTable(ByVal p_Where As clsWhere, ByVal p_ReturnData As clsData, Optional ByVal p_TableName As String = "") As String Implements iDAL.LoadDataSimpleTable
        Dim strSQL As String = ""
        Try
            Try
                Dim tTableName As String
                If p_ReturnData Is Nothing Then Throw New Exception("查询数据出错：接收实体没有实例化")
                If p_TableName = "" Then
                    tTableName = GetTableName(p_ReturnData, p_Where)
                    If tTableName = "" Then Throw New Exception("查询数据出错：在clsWhere实体和接收实体里都找不到查询的表名")
                Else
                    tTableName = p_TableName
                End If
                If p_Where Is Nothing Then p_Where = New clsWhere(True)
                If p_Where.MappingName = "" Then p_Where.MappingName = tTableName
                '去掉从表字段
                Dim tDDClassInfoData As ZALRAVEX.DD.clsDDClassInfoData = GetClassInfoDataByTableName(p_ReturnData, tTableName, True)
                Dim tTable As DataTable = tDDClassInfoData.MainTable
                ' Loops from the end. Delete only marks these freshly filled, unchanged rows, and
                ' the AcceptChanges call below physically removes them, so the builder never sees
                ' them. Example: rows whose LinkTableName is "", "B" and "" leave the first and
                ' third.
                For I As Integer = tTable.Rows.Count - 1 To 0 Step -1
                    If Not tTable.Rows(I)("LinkTableName").ToString() = "" Then
                        tTable.Rows(I).Delete()
                    End If
                Next
                tTable.AcceptChanges()
                strSQL = DBMake.FunMakeSelect(tDDClassInfoData, p_Where, p_ReturnData)
                p_ReturnData.Tables(p_Where.MappingName).Rows.Clear()
                With v_Adapter
                    .TableMappings.Clear()
                    .TableMappings.Add("Table", p_Where.MappingName)
                    .SelectCommand = New OracleClient.OracleCommand(strSQL, CType(Connection, OracleClient.OracleConnection))
                    BeginConnection()
                    If Not v_Trans Is Nothing Then
                        .SelectCommand.Transaction = v_Trans
                    End If

                    .Fill(p_ReturnData)
                    .SelectCommand.Dispose()
                End With
            Catch ex As Exception
                Throw New Exception(strSQL & vbCrLf & ex.Message)
            End Try
        Finally
            CheckConnectionClose()
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Builds a temporary clsData holding p_ReturnTable, renamed p_TableName, for the fill alone.
    ''' The class name is used only for the metadata lookup. p_Where must not be Nothing, because
    ''' it is dereferenced without a check.
    ''' </summary>
    Public Function LoadTableBySelectField(ByVal p_Where As clsWhere, ByVal p_ReturnTable As DataTable, ByVal p_ClassName As String, ByVal p_TableName As String) As String Implements iDAL.LoadTableBySelectField
        Dim strSQL As String = ""
        Try

            Dim tTempData As New clsData
            p_ReturnTable.TableName = p_TableName
            ' A DataTable can belong to only one DataSet, so this Add throws if p_ReturnTable
            ' already belongs to another DataSet.
            tTempData.Tables.Add(p_ReturnTable)
            tTempData.ClassName = p_ClassName               '设置返回data的ClassName

            If p_Where.MappingName = "" Then p_Where.MappingName = p_TableName
            '用IsDBField得到DD
            Dim tDDClassInfoData As ZALRAVEX.DD.clsDDClassInfoData = GetClassInfoDataByTableName(tTempData, p_TableName, True)
            strSQL = DBMake.FunMakeSelect(tDDClassInfoData, p_Where, tTempData)
            With v_Adapter
                .TableMappings.Clear()
                .TableMappings.Add("Table", p_Where.MappingName)
                .SelectCommand = New OracleClient.OracleCommand(strSQL, CType(Connection, OracleClient.OracleConnection))
                ' Here the data command itself gets Factory.CommandTimeOut. The metadata query
                ' gets the same timeout inside GetAdapter.
                .SelectCommand.CommandTimeout = Factory.CommandTimeOut
                BeginConnection()
                If Not v_Trans Is Nothing Then
                    .SelectCommand.Transaction = v_Trans
                End If

                ' Rows are not cleared first, so fetched rows are added to those p_ReturnTable
                ' already holds; with a primary key they are merged instead.
                .Fill(tTempData)
                .SelectCommand.Dispose()
            End With
            ' Detaching the table leaves the caller holding it without the temporary DataSet.
            tTempData.Tables.Remove(p_ReturnTable)
        Catch ex As Exception
            Throw New Exception(strSQL & vbCrLf & ex.Message)
        Finally
            CheckConnectionClose()
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Deletes by the where condition, using DELETE text built by FunMakeDelete instead of row
    ''' states. A Nothing p_Where is passed to the builder unchanged.
    ''' </summary>
    Public Function DeleteDataBySQL(ByVal p_Data As clsData, ByVal p_Where As clsWhere, Optional ByVal p_TableName As String = "") As String Implements iDAL.DeleteDataBySQL
        Dim strSQL As String = ""
        Try
            Try
                Dim tTableName As String
                If p_Data Is Nothing Then Throw New Exception("删除数据出错：实体没有实例化")
                If p_TableName = "" Then
                    tTableName = GetTableName(p_Data, p_Where)
                    If tTableName = "" Then Throw New Exception("删除数据出错：在clsWhere实体和实体里都找不到查询的表名")
                Else
                    tTableName = p_TableName
                End If
                strSQL = DBMake.FunMakeDelete(GetClassInfoDataByTableName(p_Data, tTableName, True), p_Where)
                Dim tCommand As New OracleClient.OracleCommand(strSQL, CType(Connection, OracleClient.OracleConnection))
                BeginConnection()
                If Not v_Trans Is Nothing Then
                    tCommand.Transaction = v_Trans
                End If

                tCommand.ExecuteNonQuery()
            Catch ex As Exception
                Throw New Exception(strSQL & vbCrLf & ex.Message)
            End Try
        Finally
            CheckConnectionClose()
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Sends only the rows marked Deleted to the adapter, which runs the built delete command once
    ''' for each row. p_UseTimeStamp is passed through to the builder.
    ''' </summary>
    Public Function DeleteData(ByVal p_Data As clsData, Optional ByVal p_UseTimeStamp As Boolean = False, Optional ByVal p_TableName As String = "") As String Implements iDAL.DeleteData
        Dim strSQL As String = ""
        Try
            Try
                Dim tTableName As String
                If p_Data Is Nothing Then Throw New Exception("删除数据出错：实体没有实例化")
                If p_TableName = "" Then
                    tTableName = GetTableName(p_Data, Nothing)
                    If tTableName = "" Then Throw New Exception("删除数据出错：在实体里都找不到查询的表名")
                Else
                    tTableName = p_TableName
                End If
                ' At least one deleted row is required; a table with none throws instead of doing
                ' nothing.
                If GetRowCountByState(p_Data.Tables(tTableName), DataViewRowState.Deleted) = 0 Then Throw New Exception("删除数据出错：找不到删除行")
                Dim tCommand As OracleClient.OracleCommand = DBMake.FunMakeDeleteCommand(GetClassInfoDataByTableName(p_Data, tTableName, True), p_UseTimeStamp)
                strSQL = tCommand.CommandText
                tCommand.Connection = CType(Connection, OracleClient.OracleConnection)
                With v_Adapter
                    .DeleteCommand = tCommand
                    BeginConnection()
                    If Not v_Trans Is Nothing Then
                        .DeleteCommand.Transaction = v_Trans
                    End If

                    ' Select with DataViewRowState.Deleted returns only deleted rows, so the
                    ' table's added and modified rows are left pending for other calls.
                    .Update(p_Data.Tables(tTableName).Select("", "", DataViewRowState.Deleted))
                End With
            Catch ex As Exception
                Throw New Exception(strSQL & vbCrLf & ex.Message)
            End Try
        Finally
            CheckConnectionClose()
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Sends only the rows in the Added state to the adapter, which runs the built insert command
    ''' once for each row.
    ''' </summary>
    Public Function InsertData(ByVal p_Data As clsData, Optional ByVal p_TableName As String = "") As String Implements iDAL.InsertData
        Dim strSQL As String = ""
        Try
            Try
                Dim tTableName As String
                If p_Data Is Nothing Then Throw New Exception("插入数据出错：实体没有实例化")
                If p_TableName = "" Then
                    tTableName = GetTableName(p_Data, Nothing)
                    If tTableName = "" Then Throw New Exception("插入数据出错：在实体里都找不到查询的表名")
                Else
                    tTableName = p_TableName
                End If
                ' A table with no added rows throws instead of returning quietly.
                If GetRowCountByState(p_Data.Tables(tTableName), DataViewRowState.Added) = 0 Then Throw New Exception("添加数据出错：找不到新增行")
                Dim tCommand As OracleCommand = DBMake.FunMakeInsertCommand(GetClassInfoDataByTableName(p_Data, tTableName, True))
                strSQL = tCommand.CommandText
                tCommand.Connection = CType(Connection, OracleClient.OracleConnection)
                With v_Adapter
                    .InsertCommand = tCommand
                    BeginConnection()
                    If Not v_Trans Is Nothing Then
                        .InsertCommand.Transaction = v_Trans
                    End If

                    ' Only the added rows are passed, so modified or deleted rows in the same
                    ' table stay pending.
                    .Update(p_Data.Tables(tTableName).Select("", "", DataViewRowState.Added))
                End With
            Catch ex As Exception
                Throw New Exception(strSQL & vbCrLf & ex.Message)
            End Try
        Finally
            CheckConnectionClose()
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Saves all pending changes of one table with a single Update call. An insert, update or
    ''' delete command is built only for row states that are actually present.
    ''' </summary>
    Public Function UpdateData(ByVal p_Data As clsData, Optional ByVal p_UseTimeStamp As Boolean = False, Optional ByVal p_TableName As String = "") As String Implements iDAL.UpdateData
        Dim strSQL As String = ""
        Try
            Try
                Dim tTableName As String
                Dim HaveData As Boolean
                If p_Data Is Nothing Then Throw New Exception("更新数据出错：实体没有实例化")
                If p_TableName = "" Then
                    tTableName = GetTableName(p_Data, Nothing)
                    If tTableName = "" Then Throw New Exception("更新数据出错：在实体里都找不到查询的表名")
                Else
                    tTableName = p_TableName
                End If
                Dim tDDClassInfoData As ZALRAVEX.DD.clsDDClassInfoData = GetClassInfoDataByTableName(p_Data, tTableName, True)
                If GetRowCountByState(p_Data.Tables(tTableName), DataViewRowState.Added) > 0 Then
                    Dim tCommand As OracleClient.OracleCommand = DBMake.FunMakeInsertCommand(tDDClassInfoData)
                    ' The returned text joins the built commands with " | ". For example, added
                    ' and modified rows give " | INSERT ... | UPDATE ...".
                    strSQL = " | " & tCommand.CommandText
                    tCommand.Connection = CType(Connection, OracleClient.OracleConnection)
                    v_Adapter.InsertCommand = tCommand
                    HaveData = True
                End If
                If GetRowCountByState(p_Data.Tables(tTableName), DataViewRowState.ModifiedCurrent) > 0 Then
                    ' Modified rows receive the database time in the update-time column before the
                    ' update command is built, so that value is sent with each updated row.
                    SetUpdateDT(p_Data.Tables(tTableName))
                    Dim tCommand As OracleClient.OracleCommand = DBMake.FunMakeUpdateCommand(tDDClassInfoData, p_UseTimeStamp)
                    strSQL = strSQL & " | " & tCommand.CommandText
                    tCommand.Connection = CType(Connection, OracleClient.OracleConnection)
                    v_Adapter.UpdateCommand = tCommand
                    HaveData = True
                End If
                If GetRowCountByState(p_Data.Tables(tTableName), DataViewRowState.Deleted) > 0 Then
                    Dim tCommand As OracleClient.OracleCommand = DBMake.FunMakeDeleteCommand(tDDClassInfoData, p_UseTimeStamp)
                    strSQL = strSQL & " | " & tCommand.CommandText
                    tCommand.Connection = CType(Connection, OracleClient.OracleConnection)
                    v_Adapter.DeleteCommand = tCommand
                    HaveData = True
                End If
                ' A table with no added, modified or deleted rows is an error, not a no-op.
                If Not HaveData Then
                    Throw New Exception("更新数据出错：找不到添加、更新、删除行")
                End If
                With v_Adapter
                    BeginConnection()
                    If Not v_Trans Is Nothing Then
                        If Not v_Adapter.InsertCommand Is Nothing Then
                            .InsertCommand.Transaction = v_Trans
                        End If
                        If Not v_Adapter.UpdateCommand Is Nothing Then
                            .UpdateCommand.Transaction = v_Trans
                        End If
                        If Not v_Adapter.DeleteCommand Is Nothing Then
                            .DeleteCommand.Transaction = v_Trans
                        End If
                    End If


                    ' Update processes every Added, Modified and Deleted row of that table, using
                    ' the command that matches each row's state.
                    .Update(p_Data, tTableName)

                End With
            Catch ex As Exception
                Throw New Exception(strSQL & vbCrLf & ex.Message)
            End Try
        Finally
            CheckConnectionClose()
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Calls Factory.OraclePackageName.ProcName as a stored procedure, optionally filling p_DataSet
    ''' from output cursors. It then copies output values back into p_Proc.ProcParas. The
    ''' descriptive text it builds is returned on success.
    ''' </summary>
    Public Function ExecProcedure(ByVal p_Proc As clsProcedure, ByVal p_DataSet As DataSet) As String Implements ZALRAVEX.DAL.iDAL.ExecProcedure
        Dim strError As String = ""
        Try
            '检查参数
            If p_Proc Is Nothing Then Throw New Exception("存储过程对象没有实例化")
            Dim tParaConnect As OracleClient.OracleParameter
            Dim tProcPara As clsPara
            Dim cmdSelect As New OracleCommand(Factory.OraclePackageName & "." & p_Proc.ProcName)
            With cmdSelect
                .CommandType = CommandType.StoredProcedure

                '建立存储过程参数
                For I As Integer = 0 To p_Proc.ProcParas.Length - 1
                    tProcPara = p_Proc.ProcParas(I)
                    tParaConnect = GetParameter(tProcPara)
                    .Parameters.Add(tParaConnect)
                    ' Each parameter adds a line with its name and value to the text used in error
                    ' messages; a Nothing value appears as empty.
                    strError &= vbCrLf & "参数" & tProcPara.Name & ":" & IIf(tProcPara.Value Is Nothing, "", tProcPara.Value).ToString
                Next
                strError = "Procedure:" & p_Proc.ProcName & strError
                ' Cursor results need a DataSet to fill, so mappings without one are rejected
                ' before the connection is opened.
                If p_Proc.Mapping.Count > 0 AndAlso p_DataSet Is Nothing Then
                    Throw New Exception("运行存储过程出错：指定了Mapping,则接收实体就必须实例化")
                End If
                .Connection = CType(Connection, OracleClient.OracleConnection)
                BeginConnection()
                If Not v_Trans Is Nothing Then
                    .Transaction = v_Trans
                End If
            End With
            If p_Proc.Mapping.Count > 0 Then
                For I As Integer = 0 To p_Proc.Mapping.Count - 1
                    If I = 0 Then
                        ' One output cursor parameter is added per mapping. With two mappings,
                        ' Cur_Return feeds "Table", which maps to Mapping(0), and Cur_Return1
                        ' feeds "Table1", which maps to Mapping(1).
                        tParaConnect = New OracleParameter(PARA_CURSOR_NAME, OracleType.Cursor)
                    Else
                        tParaConnect = New OracleParameter(PARA_CURSOR_NAME & I.ToString(), OracleType.Cursor)
                    End If
                    tParaConnect.Direction = ParameterDirection.Output
                    cmdSelect.Parameters.Add(tParaConnect)
                Next
                Dim adpData As New OracleDataAdapter
                With adpData

                    For I As Integer = 0 To p_Proc.Mapping.Count - 1
                        If I = 0 Then
                            .TableMappings.Add("Table", p_Proc.Mapping.Item(I).ToString) '输出参数第一个值赋值给自定义表
                        Else
                            .TableMappings.Add("Table" & I.ToString(), p_Proc.Mapping.Item(I).ToString)

                        End If
                    Next
                    .SelectCommand = cmdSelect
                    .Fill(p_DataSet)
                End With
            Else
                ' Without mappings no rows are read; only the output parameters are collected
                ' below.
                cmdSelect.ExecuteNonQuery()
            End If
            '需要检查参数，获得返回值(OUTPUT,INPUTOUTPUT)
            For I As Integer = 0 To p_Proc.ProcParas.Length - 1
                tProcPara = p_Proc.ProcParas(I)
                If tProcPara.Direction = ParameterDirection.InputOutput Or _
                   tProcPara.Direction = ParameterDirection.Output Then
                    ' Values are read back by parameter name. A DBNull result leaves the caller's
                    ' previous Value unchanged.
                    If Not cmdSelect.Parameters.Item(tProcPara.Name).Value Is System.Convert.DBNull Then
                        tProcPara.Value = cmdSelect.Parameters.Item(tProcPara.Name).Value
                    End If
                End If
            Next

        Catch ex As Exception
            Throw New Exception(strError & vbCrLf & ex.Message)
        Finally
            CheckConnectionClose()
        End Try
        Return strError
    End Function

    ''' <summary>
    ''' Builds only the where-clause text. If either name is empty, the builder gets a new
    ''' clsDDClassInfoData(True) and no metadata is read from the database.
    ''' </summary>
    Public Function GetWhereSQL(ByVal p_Where As clsWhere, ByVal p_ClassName As String, ByVal p_TableName As String) As String Implements iDAL.GetWhereSQL
        Dim tData As New clsData
        Dim strSQL As String = ""
        tData.ClassName = p_ClassName
        Dim tDDClassInfoData As ZALRAVEX.DD.clsDDClassInfoData
        If p_ClassName = "" Or p_TableName = "" Then
            tDDClassInfoData = New ZALRAVEX.DD.clsDDClassInfoData(True)
        Else
            tDDClassInfoData = GetClassInfoDataByTableName(tData, p_TableName, False)
        End If
        strSQL = DBMake.FunMakeWhere(p_Where, tDDClassInfoData)
        Return strSQL
    End Function
    ''' <summary>
    ''' Checks that a where object gives runnable SQL by building the full select and executing it.
    ''' It returns "" on success, otherwise CheckSQL's message, or the SQL and error text when
    ''' building fails.
    ''' </summary>
    Public Function CheckWhereSQL(ByVal p_Data As clsData, ByVal p_Where As clsWhere) As String Implements iDAL.CheckWhereSQL
        Dim strError As String = ""
        Dim strSQL As String = ""
        Try
            Try
                If p_Where Is Nothing Then Throw New Exception("检查查询实体出错：clsWhere实体没有实例化")
                Dim tTableName As String = GetTableName(p_Data, p_Where)
                If tTableName = "" Then Throw New Exception("检查查询实体出错：在clsWhere实体和接收实体里都找不到查询的表名")
                strSQL = DBMake.FunMakeSelect(GetClassInfoDataByTableName(p_Data, tTableName, True), p_Where, p_Data)
                If strSQL <> "" Then
                    ' Wrapping the select in a rownum <= 1 filter limits the trial run to at most
                    ' one row. An empty build result is left empty, and CheckSQL reports it as
                    ' such.
                    strSQL = "select * from (" & strSQL & ") where rownum <= 1"
                End If
                Return CheckSQL(strSQL)
            Catch ex As Exception
                strError = strSQL & vbCrLf & ex.Message
            End Try
        Finally
            CheckConnectionClose()
        End Try
        Return strError
    End Function


    ''' <summary>
    ''' Only text that starts with "select" is executed; Option Compare Text makes "SELECT" match
    ''' too, but leading spaces do not. Any other text comes back as the error string itself, and an
    ''' empty string gives a fixed message.
    ''' </summary>
    Public Function CheckSQL(ByVal p_SQL As String) As String Implements iDAL.CheckSQL
        Dim strError As String = ""
        Try
            If p_SQL.Length >= 6 AndAlso p_SQL.Substring(0, 6) = "select" Then
                Dim tDataPara As New clsParaPackage
                tDataPara.CommandText = p_SQL
                ' ExecuteNonQuery runs the select without reading any rows. Any failure collapses
                ' into the fixed message below, and the provider's details are not returned.
                ExecSQLNonQuery(tDataPara)
            Else
                If p_SQL = "" Then
                    strError = "组合数据为空！"
                Else
                    strError = p_SQL
                End If
            End If
        Catch ex As Exception
            strError = "组合条件有错！"
        End Try
        Return strError
    End Function

    ''' <summary>
    ''' A second call while a transaction is open does nothing, so transactions do not nest. The
    ''' transaction is bound to the instance connection.
    ''' </summary>
    Public Sub BeginTrans() Implements iDAL.BeginTrans
        If v_Trans Is Nothing Then
            BeginConnection()
            v_Trans = CType(Connection, OracleClient.OracleConnection).BeginTransaction
        End If
    End Sub
    ''' <summary>
    ''' Dispose and the reset run even when Commit throws, so the instance always leaves transaction
    ''' mode. If Commit throws, the exception propagates and the close below is skipped.
    ''' </summary>
    Public Sub CommitTrans() Implements iDAL.CommitTrans
        If Not v_Trans Is Nothing Then
            Try
                v_Trans.Commit()
            Finally
                v_Trans.Dispose()
                v_Trans = Nothing
            End Try
        End If
        CloseConnection()

    End Sub
    ''' <summary>
    ''' Mirrors CommitTrans: the transaction is always cleared, and the connection is closed after a
    ''' successful rollback or when no transaction existed.
    ''' </summary>
    Public Sub RollbackTrans() Implements iDAL.RollbackTrans
        If Not v_Trans Is Nothing Then
            Try
                v_Trans.Rollback()
            Finally
                v_Trans.Dispose()
                v_Trans = Nothing
            End Try
        End If
        CloseConnection()
    End Sub
    ''' <summary>
    ''' Uses its own connection built from p_ConnectionStr, not this instance's. It returns "" on
    ''' success or the provider's error message.
    ''' </summary>
    Public Function TestConnection(ByVal p_ConnectionStr As String) As String Implements iDAL.TestConnection
        Dim strError As String = ""
        Try
            Dim tConn As New OracleConnection(p_ConnectionStr)
            tConn.Open()
            tConn.Close()
        Catch ex As Exception
            Return ex.Message
        End Try
        Return strError
    End Function
#End Region
#Region " Private Function "
    ''' <summary>
    ''' Opens the connection only when it is not already open, so repeated calls within a
    ''' transaction reuse it. Open failures are rethrown with a message that singles out an empty
    ''' connection string.
    ''' </summary>
    Public Sub BeginConnection() Implements iDAL.BeginConnection
        If Connection.State <> ConnectionState.Open Then
            Try
                Connection.Open()
            Catch ex As Exception
                If Connection.ConnectionString = "" Then
                    Throw New Exception("无法连接数据库：连接字符串为空！")
                Else
                    Throw New Exception("无法连接数据库：" & ex.Message)
                End If
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Closes the connection without ending any transaction. CheckConnectionClose is the guarded
    ''' form used after each operation.
    ''' </summary>
    Public Sub CloseConnection() Implements iDAL.CloseConnection
        If Connection Is Nothing Then
            Exit Sub
        End If
        If Connection.State = ConnectionState.Open Then
            Connection.Close()
        End If
    End Sub
    Private Sub CheckConnectionClose()
        ' Called from every Finally block; inside a transaction the connection must stay open for
        ' the next command.
        If v_Trans Is Nothing Then
            CloseConnection()
        End If
    End Sub
    ''' <summary>
    ''' Returns the name of the first table in p_Data, or "" when p_Data is Nothing or has no
    ''' tables. p_Where is not read.
    ''' </summary>
    Private Shared Function GetTableName(ByVal p_Data As clsData, ByVal p_Where As clsWhere) As String
        Dim strName As String = ""
        Try
            If strName = "" Then
                If Not p_Data Is Nothing Then
                    If p_Data.Tables.Count > 0 Then
                        strName = p_Data.Tables(0).TableName
                    End If
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return strName
    End Function
    ''' <summary>
    ''' Builds an adapter over zdDDClassInfo but does not open it. Filtering by class and table uses
    ''' bound :ClassName and :TableName parameters, with Nothing replaced by "". Results map to a
    ''' table named zdDDClassInfo.
    ''' </summary>
    Private Shared Function GetAdapter(ByVal p_ClassName As String, ByVal p_TableName As String, ByVal p_OnlyDBField As Boolean, Optional ByVal p_IsSelect As Boolean = False) As OracleClient.OracleDataAdapter
        Dim tadp As New OracleClient.OracleDataAdapter
        tadp.SelectCommand = New OracleClient.OracleCommand

        Dim strSQL As String
        If p_ClassName = "" And p_TableName = "" Then
            strSQL = SQL_SELECT_DDCLASSINFO
        Else
            strSQL = "Select * from zdDDClassInfo Where ClassName=:ClassName and TableName=:TableName "
            tadp.SelectCommand.Parameters.AddWithValue("ClassName", If(p_ClassName, ""))
            tadp.SelectCommand.Parameters.AddWithValue("TableName", If(p_TableName, ""))
            ' Without p_IsSelect only rows with IsDBField=1 are kept. With it, rows whose
            ' FieldName contains a space are also kept. The numeric 1 is concatenated into the
            ' text as "1".
            If p_IsSelect Then strSQL += " and (IsDBField=" & 1 & " or instr(FieldName,' ')>0)" Else strSQL += " and IsDBField=" & 1
        End If
        tadp.SelectCommand.CommandText = strSQL
        tadp.SelectCommand.CommandType = CommandType.Text
        tadp.SelectCommand.CommandTimeout = Factory.CommandTimeOut
        tadp.TableMappings.Add("Table", "zdDDClassInfo")
        Return tadp
    End Function

    ''' <summary>
    ''' Tables that clsSysTable recognizes take their metadata from there without a query. Other
    ''' tables read their zdDDClassInfo rows through a private connection, which requires p_Data to
    ''' be non-Nothing for its ClassName.
    ''' </summary>
    Private Function GetClassInfoDataByTableName(ByVal p_Data As clsData, ByVal p_TableName As String, Optional ByVal p_OnlyDBField As Boolean = True, Optional ByVal p_IsSelect As Boolean = False) As ZALRAVEX.DD.clsDDClassInfoData
        Dim ta As OracleClient.OracleDataAdapter = Nothing
        Dim tConnection As OracleClient.OracleConnection = Nothing
        Try
            If clsSysTable.IsSysTable(p_TableName) Then
                Return clsSysTable.GetClassInfoDataByTableName(p_Data, p_TableName)
            Else
                Dim tDDClassInfoData As New ZALRAVEX.DD.clsDDClassInfoData(True)
                tConnection = New OracleClient.OracleConnection(ConnectionStr)
                ta = GetAdapter(p_Data.ClassName, p_TableName, p_OnlyDBField, p_IsSelect)
                ta.SelectCommand.Connection = tConnection
                tConnection.Open()
                ta.Fill(tDDClassInfoData)
                ta.SelectCommand.Dispose()
                If Not tConnection Is Nothing Then
                    tConnection.Close()
                End If
                ' No rows for this class and table pair is a hard error, since the builders need
                ' at least one field definition.
                If tDDClassInfoData.Tables("zdDDClassInfo").Rows.Count = 0 Then
                    Throw New Exception("[类" & p_Data.ClassName & "的表" & p_TableName & "]在zdDDClassInfo里找不到信息")
                End If
                '设置Query中的TableName
                tDDClassInfoData.QueryTableName = p_TableName
                Return tDDClassInfoData
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not tConnection Is Nothing Then
                If tConnection.State = ConnectionState.Open Then tConnection.Close()
            End If
            If Not ta Is Nothing Then
                ta.Dispose()
            End If
        End Try
    End Function

    '07/21/2004:自动添加updatedt的更新值
    Private Sub SetUpdateDT(ByVal p_Table As DataTable)
        ' Looks for the update-time column by name, case-insensitively under Option Compare Text.
        ' Only tables that have the column are stamped.
        Dim HaveUpdateDT As Boolean = False
        For I As Integer = 0 To p_Table.Columns.Count - 1
            If p_Table.Columns(I).ColumnName = clsDBMake.UpdateDTFieldName Then
                HaveUpdateDT = True
                Exit For
            End If
        Next
        If HaveUpdateDT Then
            ' One database time is fetched and written to every modified row, so all rows in a
            ' save share the same stamp. GetDBTime opens the connection itself and, outside a
            ' transaction, closes it again.
            Dim tDBTime As Date = GetDBTime()
            Dim tDV As New DataView(p_Table)
            ' Only ModifiedCurrent rows are stamped; added rows keep whatever value they already
            ' have.
            tDV.RowStateFilter = DataViewRowState.ModifiedCurrent
            For I As Integer = 0 To tDV.Count - 1
                tDV.Item(I).Item(clsDBMake.UpdateDTFieldName) = tDBTime
            Next
        End If
    End Sub

    Private Function GetParameter(ByVal p_ProPara As clsPara) As OracleClient.OracleParameter
        ' The provider type comes from GetDBType. Size and Direction are copied below, so output
        ' parameters keep the length the caller declared.
        Dim paraSelect As New OracleClient.OracleParameter(p_ProPara.Name, GetDBType(p_ProPara.DBType))

        If Not p_ProPara.Value Is Nothing Then
            paraSelect.Value = p_ProPara.Value
        Else
            ' A Nothing value becomes DBNull.Value, so the provider sends SQL NULL.
            paraSelect.Value = DBNull.Value
        End If

        paraSelect.Size = p_ProPara.Size

        paraSelect.Direction = p_ProPara.Direction

        Return paraSelect
    End Function
    ''' <summary>
    ''' Number maps to Float, and any type not listed falls back to VarChar.
    ''' </summary>
    Private Function GetDBType(ByVal p_Type As MyDBType) As OracleClient.OracleType
        Select Case p_Type
            Case MyDBType.Datetime
                Return OracleClient.OracleType.DateTime
            Case MyDBType.Image
                Return OracleClient.OracleType.Blob
            Case MyDBType.Int
                Return OracleClient.OracleType.Int32
            Case MyDBType.Number
                Return OracleClient.OracleType.Float
            Case MyDBType.Nvarchar
                Return OracleClient.OracleType.NVarChar
            Case MyDBType.VarChar
                Return OracleClient.OracleType.VarChar
            Case Else
                Return OracleClient.OracleType.VarChar
        End Select
    End Function
    Private Sub FormatParaPackage(ByVal p_DataPara As clsParaPackage)
        If p_DataPara Is Nothing Then Exit Sub
        If Not p_DataPara.ParaList Is Nothing Then
            For I As Integer = 0 To p_DataPara.ParaList.Length - 1
                Dim ParaName As String = p_DataPara.ParaList(I).Name
                Dim NewParaName As String = ParaName.Replace("@", ":")
                p_DataPara.CommandText = p_DataPara.CommandText.Replace(ParaName, NewParaName)
                p_DataPara.ParaList(I).Name = ParaName.Replace("@", "")
            Next
        End If
    End Sub
    ''' <summary>
    ''' Counts rows in the given state through a DataView filter. For example, a table with three
    ''' rows, one of them deleted, gives 1 for Deleted.
    ''' </summary>
    Private Shared Function GetRowCountByState(ByVal p_Table As DataTable, ByVal p_State As DataViewRowState) As Integer
        Dim tDV As New DataView(p_Table)
        tDV.RowStateFilter = p_State
        Return tDV.Count
    End Function
#End Region
End Class
