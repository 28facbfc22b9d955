' Implements iDAL for SQL Server. It builds SQL with a shared clsMsSqlMake from column metadata
' read out of zdDDClassInfo, then runs it: filling DataSets, running scalar and non-query commands
' and stored procedures, and sending a DataSet's added, modified and deleted rows back through one
' reused SqlDataAdapter. Most operations open the lazily created Connection through
' BeginConnection, attach the open SqlTransaction when there is one, and end in
' CheckConnectionClose, which closes the connection only when no transaction is pending. Metadata
' lookups use their own short-lived connections, so they run outside that transaction. A
' transaction spans calls as BeginTrans, then any operations, then CommitTrans or RollbackTrans.
Option Compare Text

Imports System.Data.SqlClient
Imports ZALRAVEX.Query

<CLSCompliant(False)> _
Friend Class clsMssqlDAL
    Implements IDisposable
    Implements iDAL

    ''' <summary>
    ''' One adapter per instance, created in the constructor and reused by LoadData,
    ''' LoadDataSimpleTable, LoadTableBySelectField, DeleteData, InsertData and UpdateData; each
    ''' call replaces its SelectCommand or change commands and, for loads, clears its TableMappings
    ''' first.
    ''' </summary>
    Private v_Adapter As SqlDataAdapter
    ''' <summary>
    ''' Reads the database server's clock rather than the local machine's, so timestamps from
    ''' different clients agree.
    ''' </summary>
    Private Const SQL_DATETIME As String = "select Getdate()"
    Private Const SQL_SELECT_DDCLASSINFO As String = "Select * from zdDDClassInfo"
    ''' <summary>
    ''' Non-Nothing only between BeginTrans and CommitTrans or RollbackTrans; every command method
    ''' checks it and enlists, and CheckConnectionClose keeps the connection open while it is set.
    ''' </summary>
    Private v_Trans As SqlTransaction
#Region "属性"
    '组合SQL是用到的对象
    Private Shared _DBMake As clsMsSqlMake
    ''' <summary>
    ''' Created on first read and held in a Shared field, so every instance of this class uses the
    ''' same SQL builder.
    ''' </summary>
    Protected Shared ReadOnly Property DBMake() As clsMsSqlMake
        Get
            If _DBMake Is Nothing Then
                _DBMake = New clsMsSqlMake
            End If

            Return _DBMake
        End Get
    End Property

    Private Shared _DefaultConnectionStr As String
    ''' <summary>
    ''' Shared by all instances; used by any instance whose own ConnectionStr was never set or was
    ''' set to an empty string.
    ''' </summary>
    Friend Shared Property DefaultConnectionStr() As String
        Get
            Return _DefaultConnectionStr
        End Get
        Set(ByVal Value As String)
            _DefaultConnectionStr = Value
        End Set
    End Property
    Private _ConnectionStr As String
    ''' <summary>
    ''' Under VB string comparison an unset (Nothing) field also equals "", so both fall back to
    ''' DefaultConnectionStr.
    ''' </summary>
    Public Property ConnectionStr() As String Implements iDAL.ConnectionStr
        Get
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

    Private v_Connection As SqlConnection
    ''' <summary>
    ''' The SqlConnection is built from ConnectionStr on first read only; changing ConnectionStr
    ''' afterwards does not affect a connection that already exists.
    ''' </summary>
    Public Property Connection() As IDbConnection Implements iDAL.Connection
        Get
            If v_Connection Is Nothing Then
                v_Connection = New SqlClient.SqlConnection(ConnectionStr)
            End If
            Return v_Connection
        End Get
        Set(ByVal Value As IDbConnection)
            ' The value must be a SqlConnection or Nothing; any other IDbConnection makes CType
            ' throw. Assigning Nothing makes the next read build a fresh connection.
            v_Connection = CType(Value, SqlConnection)
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Only the reusable adapter is made here; the connection waits until the first read of
    ''' Connection.
    ''' </summary>
    Public Sub New()
        v_Adapter = New SqlDataAdapter
    End Sub

    '析构函数
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)            '释放
        GC.SuppressFinalize(Me)  ' 不要运行分析器.
    End Sub
    ''' <summary>
    ''' With disposing False nothing is released, so the connection and adapter are freed only
    ''' through an explicit Dispose call. v_Adapter is set to Nothing afterwards, and the methods
    ''' that use it then fail.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposing Then
            Return
        End If
        Me.CloseConnection()

        If Not v_Adapter Is Nothing Then
            If Not v_Adapter.SelectCommand Is Nothing Then
                If Not Me.Connection Is Nothing Then
                    Connection.Close()
                    Connection = Nothing
                End If
                v_Adapter.SelectCommand.Dispose()
            End If
            v_Adapter.Dispose()
            v_Adapter = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs arbitrary command text with parameters and fills p_Data, returning the command text. It
    ''' uses its own adapter, not v_Adapter, so the shared adapter's mappings are left alone.
    ''' </summary>
    Public Function ExecSQL(ByVal p_DataPara As clsParaPackage, ByVal p_Data As DataSet) As String Implements iDAL.ExecSQL
        Dim v_SQL As String = ""

        Try

            Try
                Dim v_Para As SqlParameter
                Dim i As Integer

                v_SQL = p_DataPara.CommandText
                Dim AdapterExec As New SqlDataAdapter(p_DataPara.CommandText, CType(Connection, SqlConnection))

                With AdapterExec
                    .SelectCommand.CommandType = CommandType.Text
                    .SelectCommand.CommandTimeout = Factory.CommandTimeOut

                    If p_DataPara.Mapping IsNot Nothing Then

                        ' Each result set is named by SqlDataAdapter as "Table", "Table1",
                        ' "Table2" and so on; for example Mapping ("Orders", "Lines") sends the
                        ' first result set into table Orders and the second into Lines.
                        For i = 0 To p_DataPara.Mapping.Count - 1
                            If i = 0 Then
                                .TableMappings.Add("Table", p_DataPara.Mapping(i))
                            Else
                                .TableMappings.Add("Table" & i.ToString, p_DataPara.Mapping(i))
                            End If
                        Next
                    End If

                    If Not p_DataPara.ParaList Is Nothing Then
                        For i = 0 To p_DataPara.ParaList.Length - 1
                            v_Para = GetParameter(p_DataPara.ParaList(i))
                            .SelectCommand.Parameters.Add(v_Para)
                        Next
                    End If

                    ' Opening must come before the transaction is attached and before Fill;
                    ' because the connection is already open, Fill leaves it open for the Finally
                    ' block to decide.
                    Me.BeginConnection()

                    If Not v_Trans Is Nothing Then
                        .SelectCommand.Transaction = v_Trans
                    End If

                    .Fill(p_Data)
                    .SelectCommand.Dispose()
                End With

                Return v_SQL

            Catch err As Exception
                ' The original exception is replaced by a plain Exception whose message starts
                ' with the SQL, so callers see which statement failed but lose the original
                ' exception type.
                Throw New Exception(v_SQL & vbCrLf & err.Message)
            End Try
        Finally
            CheckConnectionClose()
        End Try
    End Function

    ''' <summary>
    ''' Same flow as ExecSQL but with ExecuteNonQuery and no table mappings; the affected-row count
    ''' is discarded and the command text is returned.
    ''' </summary>
    Public Function ExecSQLNonQuery(ByVal p_DataPara As clsParaPackage) As String Implements iDAL.ExecSQLNonQuery
        Dim v_SQL As String = ""

        Try
            Try
                Dim v_Para As SqlParameter
                Dim i As Integer

                v_SQL = p_DataPara.CommandText
                Dim CmdExec As New SqlCommand(p_DataPara.CommandText, CType(Connection, SqlConnection))

                With CmdExec
                    .CommandType = CommandType.Text
                    .CommandTimeout = Factory.CommandTimeOut

                    If Not p_DataPara.ParaList Is Nothing Then
                        For i = 0 To p_DataPara.ParaList.Length - 1
                            v_Para = GetParameter(p_DataPara.ParaList(i))
                            .Parameters.Add(v_Para)
                        Next
                    End If

                    Me.BeginConnection()

                    If Not v_Trans Is Nothing Then
                        .Transaction = v_Trans
                    End If

                    .ExecuteNonQuery()
                End With

                Return v_SQL

            Catch err As Exception
                Throw New Exception(v_SQL & vbCrLf & err.Message)
            End Try
        Finally
            CheckConnectionClose()
        End Try
    End Function

    ''' <summary>
    ''' No CommandTimeout is set here, so the SqlCommand default applies.
    ''' </summary>
    Public Function GetDBTime() As Date Implements iDAL.GetDBTime
        Try
            Try
                Dim CmdDate As New SqlCommand(SQL_DATETIME, CType(Connection, SqlConnection))
                With CmdDate
                    .CommandType = CommandType.Text

                    Me.BeginConnection()
                    If Not v_Trans Is Nothing Then
                        .Transaction = v_Trans
                    End If

                    GetDBTime = CDate(.ExecuteScalar)
                End With

            Catch err As Exception
                ' Any failure is swallowed and the default Date value is returned; callers cannot
                ' tell a failure from a real result except by that value.
                Return Nothing
            End Try
        Finally
            CheckConnectionClose()
        End Try
    End Function

    ''' <summary>
    ''' Counts the rows a LoadData-style query would return and stores the count, as a string, in
    ''' p_ReturnData.ReturnValue; the Count SQL is returned. A p_Where of Nothing becomes a default
    ''' clsWhere before the SQL is built.
    ''' </summary>
    Public Function GetRowCount(ByVal p_Where As clsWhere, _
                              ByVal p_ReturnData As clsData, Optional ByVal p_TableName As String = "") As String Implements iDAL.GetRowCount
        Dim v_SQL As String = ""

        Try
            Try
                If p_ReturnData Is Nothing Then
                    Throw New Exception("查询数据出错：接收实体没有实例化")
                End If

                If p_Where Is Nothing Then
                    p_Where = New clsWhere(True)
                End If

                Dim v_TableName As String
                If p_TableName = "" Then
                    '检查查询的表名
                    v_TableName = GetTableName(p_ReturnData, p_Where)
                    If v_TableName = "" Then
                        Throw New Exception("查询数据出错：在clsWhere实体和接收实体里都找不到查询的表名")
                    End If

                Else
                    v_TableName = p_TableName
                End If

                '组合查询语句
                v_SQL = DBMake.FunMakeSelect(GetClassInfoDataByTableName(p_ReturnData, v_TableName), p_Where, p_ReturnData)

                '组合查询总行数的语句
                Dim v_Index As Integer = v_SQL.ToUpper.IndexOf(" FROM")
                ' Everything before the first " FROM" (searched case-insensitively) is replaced.
                ' For example "Select a, b from T where x=1" becomes "Select Count(*)  from T
                ' where x=1". If no " FROM" is found, IndexOf gives -1 and Substring throws, which
                ' is wrapped below.
                v_SQL = "Select Count(*) " & v_SQL.Substring(v_Index)
                Dim CmdSelect As New SqlCommand(v_SQL, CType(Connection, SqlConnection))
                With CmdSelect
                    .CommandType = CommandType.Text
                    .CommandTimeout = Factory.CommandTimeOut

                    Me.BeginConnection()
                    If Not v_Trans Is Nothing Then
                        .Transaction = v_Trans
                    End If

                    ' ExecuteScalar returns the single Count(*) value.
                    p_ReturnData.ReturnValue = .ExecuteScalar.ToString
                End With
            Catch err As Exception
                Throw New Exception(v_SQL & vbCrLf & err.Message)
            End Try
        Finally
            CheckConnectionClose()
        End Try

        Return v_SQL
    End Function

    ''' <summary>
    ''' Loads every row of zdDDClassInfo into a new clsDDClassInfoData, on a connection of its own
    ''' that is opened and closed here and is never enlisted in v_Trans. Errors propagate unchanged.
    ''' </summary>
    Public Function LoadDDClassInfoData() As DD.clsDDClassInfoData Implements iDAL.LoadDDClassInfoData
        Dim v_Adapter As SqlDataAdapter = Nothing
        Dim v_Conn As SqlConnection = Nothing
        Try

            LoadDDClassInfoData = New DD.clsDDClassInfoData(True)

            v_Conn = New SqlConnection(ConnectionStr)
            v_Adapter = GetAdapter("", "", True)
            v_Adapter.SelectCommand.Connection = v_Conn

            v_Conn.Open()
            v_Adapter.Fill(LoadDDClassInfoData)
            v_Adapter.SelectCommand.Dispose()
            If Not v_Conn Is Nothing Then
                v_Conn.Close()
            End If

            Return LoadDDClassInfoData
        Catch err As Exception
            Throw err
        Finally
            If Not v_Conn Is Nothing Then
                If v_Conn.State = ConnectionState.Open Then
                    v_Conn.Close()
                End If
            End If

            If Not v_Adapter Is Nothing Then
                v_Adapter.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Fills p_ReturnData with rows chosen by p_Where, returning the SQL used. The table name comes
    ''' from p_TableName or else from the first table in p_ReturnData, and p_Where.MappingName
    ''' defaults to it. Unlike GetRowCount, this asks for metadata with both flags True, so fields
    ''' whose name contains a space are included too.
    ''' </summary>
    Public Function LoadData(ByVal p_Where As clsWhere, _
                                              ByVal p_ReturnData As clsData, Optional ByVal p_TableName As String = "") As String Implements iDAL.LoadData
        Dim v_SQL As String = ""

        Try
            Try
                If p_ReturnData Is Nothing Then
                    Throw New Exception("查询数据出错：接收实体没有实例化")
                End If

                Dim v_TableName As String
                If p_TableName = "" Then
                    '检查查询的表名
                    v_TableName = GetTableName(p_ReturnData, p_Where)
                    If v_TableName = "" Then
                        Throw New Exception("查询数据出错：在clsWhere实体和接收实体里都找不到查询的表名")
                    End If

                Else
                    v_TableName = p_TableName
                End If

                If p_Where Is Nothing Then
                    p_Where = New clsWhere(True)
                End If

                ' MappingName picks both the target DataTable and the adapter mapping below, so it
                ' must name a table that exists in p_ReturnData.
                If p_Where.MappingName = "" Then
                    p_Where.MappingName = v_TableName
                End If

                '组合查询语句
                v_SQL = DBMake.FunMakeSelect(GetClassInfoDataByTableName(p_ReturnData, v_TableName, True, True), p_Where, p_ReturnData)
                ' Clearing first makes the load replace the table's rows instead of appending to
                ' them; if no table has MappingName, Tables returns Nothing and this line throws.
                p_ReturnData.Tables(p_Where.MappingName).Rows.Clear()

                '正式运行查询语句
                With v_Adapter
                    ' Clearing removes the mapping left by the previous call on this shared
                    ' adapter, so the single result set goes only into MappingName.
                    .TableMappings.Clear()
                    .TableMappings.Add("Table", p_Where.MappingName)
                    .SelectCommand = New SqlCommand(v_SQL, CType(Connection, SqlConnection))
                    .SelectCommand.CommandTimeout = Factory.CommandTimeOut
                    Me.BeginConnection()

                    If Not v_Trans Is Nothing Then
                        .SelectCommand.Transaction = v_Trans
                    End If

                    .Fill(p_ReturnData)
                    .SelectCommand.Dispose()
                End With

            Catch err As Exception
                Throw New Exception(v_SQL & vbCrLf & err.Message)
            End Try
        Finally
            CheckConnectionClose()
        End Try

        Return v_SQL
    End Function

    ''' <summary>
    ''' Same as LoadData, except that metadata rows with a non-empty LinkTableName are dropped
    ''' before the SQL is built, so the query covers only the main table's own fields.
    ''' </summary>
    Public Function LoadDataSimpleTable(ByVal p_Where As clsWhere, _
                                 ByVal p_ReturnData As clsData, Optional ByVal p_TableName As String = "") As String Implements iDAL.LoadDataSimpleTable
        Dim v_SQL As String = ""

        Try
            Try
                If p_ReturnData Is Nothing Then
                    Throw New Exception("查询数据出错：接收实体没有实例化")
                End If

                Dim v_TableName As String
                If p_TableName = "" Then
                    '检查查询的表名
                    v_TableName = GetTableName(p_ReturnData, p_Where)
                    If v_TableName = "" Then
                        Throw New Exception("查询数据出错：在clsWhere实体和接收实体里都找不到查询的表名")
                    End If

                Else
                    v_TableName = p_TableName
                End If

                If p_Where Is Nothing Then
                    p_Where = New clsWhere(True)
                End If

                If p_Where.MappingName = "" Then
                    p_Where.MappingName = v_TableName
                End If

                Dim v_DDInfo As ZALRAVEX.DD.clsDDClassInfoData
                v_DDInfo = GetClassInfoDataByTableName(p_ReturnData, v_TableName)

                With v_DDInfo.MainTable
                    Dim i As Integer

                    ' Walks backwards so a deletion does not shift the index of rows not yet
                    ' visited.
                    For i = .Rows.Count - 1 To 0 Step -1
                        If .Rows(i).Item("LinkTableName").ToString <> "" Then
                            .Rows(i).Delete()
                        End If
                    Next

                    ' Rows just filled are Unchanged, so Delete only marks them; AcceptChanges
                    ' removes the marked rows so FunMakeSelect never sees them.
                    .AcceptChanges()
                End With

                '组合查询语句
                v_SQL = DBMake.FunMakeSelect(v_DDInfo, p_Where, p_ReturnData)
                p_ReturnData.Tables(p_Where.MappingName).Rows.Clear()

                '正式运行查询语句
                With v_Adapter
                    .TableMappings.Clear()
                    .TableMappings.Add("Table", p_Where.MappingName)
                    .SelectCommand = New SqlCommand(v_SQL, CType(Connection, SqlConnection))
                    .SelectCommand.CommandTimeout = Factory.CommandTimeOut
                    Me.BeginConnection()

                    If Not v_Trans Is Nothing Then
                        .SelectCommand.Transaction = v_Trans
                    End If

                    .Fill(p_ReturnData)
                    .SelectCommand.Dispose()
                End With

            Catch err As Exception
                Throw New Exception(v_SQL & vbCrLf & err.Message)
            End Try
        Finally
            CheckConnectionClose()
        End Try

        Return v_SQL
    End Function

    ''' <summary>
    ''' Fills a caller-supplied DataTable by wrapping it in a temporary clsData named p_ClassName.
    ''' Metadata is read with p_OnlyDBField True and p_IsSelect False. p_Where must not be Nothing,
    ''' because its MappingName is read directly.
    ''' </summary>
    Public Function LoadTableBySelectField(ByVal p_Where As clsWhere, ByVal p_ReturnTable As DataTable, _
                                           ByVal p_ClassName As String, ByVal p_TableName As String) As String Implements iDAL.LoadTableBySelectField
        Dim v_SQL As String = ""

        Try
            Dim v_DataTW As New clsData
            Dim v_Info As ZALRAVEX.DD.clsDDClassInfoData

            With v_DataTW
                If p_ReturnTable Is Nothing Then
                    Throw New Exception("DAL.LoadTableBySelectField时出错：请初始化参数p_ReturnTable")
                End If

                p_ReturnTable.TableName = p_TableName
                ' A DataTable can belong to only one DataSet, so p_ReturnTable must not
                ' already be in another one. It is renamed to p_TableName so the mapping fills
                ' it, and is taken out of v_DataTW again after the fill.
                .Tables.Add(p_ReturnTable)

                .ClassName = p_ClassName

                ' If the caller set a MappingName other than p_TableName, Fill would put the rows
                ' into a new table inside v_DataTW instead of into p_ReturnTable.
                If p_Where.MappingName = "" Then p_Where.MappingName = p_TableName

                v_Info = GetClassInfoDataByTableName(v_DataTW, p_TableName, True, False)
                v_SQL = DBMake.FunMakeSelect(v_Info, p_Where, v_DataTW)

                With v_Adapter
                    .TableMappings.Clear()
                    .TableMappings.Add("Table", p_Where.MappingName)
                    .SelectCommand = New SqlCommand(v_SQL, CType(Connection, SqlConnection))
                    .SelectCommand.CommandTimeout = Factory.CommandTimeOut

                    Me.BeginConnection()

                    If Not v_Trans Is Nothing Then
                        .SelectCommand.Transaction = v_Trans
                    End If

                    .Fill(v_DataTW)
                    .SelectCommand.Dispose()
                End With
                ' The filled table goes back to the caller, free to be loaded again.
                .Tables.Remove(p_ReturnTable)
            End With

        Catch err As Exception
            Throw New Exception(v_SQL & vbCrLf & err.Message)
        Finally
            CheckConnectionClose()
        End Try

        Return v_SQL
    End Function

    ''' <summary>
    ''' Deletes directly in the database with a DELETE built from p_Where. No DataRow state is read
    ''' or changed, and the affected-row count is not returned.
    ''' </summary>
    Public Function DeleteDataBySQL(ByVal p_Data As clsData, ByVal p_Where As clsWhere, Optional ByVal p_TableName As String = "") As String Implements iDAL.DeleteDataBySQL
        Dim v_SQL As String = ""

        Try
            Try
                If p_Data Is Nothing Then
                    Throw New Exception("删除数据出错：实体没有实例化")
                End If

                Dim v_TableName As String
                If p_TableName = "" Then
                    '检查查询的表名
                    v_TableName = GetTableName(p_Data, p_Where)
                    If v_TableName = "" Then
                        Throw New Exception("删除数据出错：在clsWhere实体和实体里都找不到查询的表名")
                    End If

                Else
                    v_TableName = p_TableName
                End If

                v_SQL = DBMake.FunMakeDelete(GetClassInfoDataByTableName(p_Data, v_TableName), p_Where)

                Dim v_DeleteCmd As New SqlCommand(v_SQL, CType(Connection, SqlConnection))
                v_DeleteCmd.CommandTimeout = Factory.CommandTimeOut

                Me.BeginConnection()

                If Not v_Trans Is Nothing Then
                    v_DeleteCmd.Transaction = v_Trans
                End If

                v_DeleteCmd.ExecuteNonQuery()
            Catch err As Exception
                Throw New Exception(v_SQL & vbCrLf & err.Message)
            End Try
        Finally
            CheckConnectionClose()
        End Try

        Return v_SQL
    End Function

    ''' <summary>
    ''' Sends only the rows of the table that are in Deleted state, so pending inserts and edits in
    ''' the same table stay pending. p_UseTimeStamp is passed to the builder, which decides how each
    ''' row is matched.
    ''' </summary>
    Public Function DeleteData(ByVal p_Data As clsData, _
                               Optional ByVal p_UseTimeStamp As Boolean = False, _
                               Optional ByVal p_TableName As String = "") As String Implements iDAL.DeleteData
        Dim v_SQL As String = ""

        Try
            Try
                If p_Data Is Nothing Then
                    Throw New Exception("删除数据出错：实体没有实例化")
                End If

                '合成删除查询
                Dim v_TableName As String
                If p_TableName = "" Then
                    v_TableName = GetTableName(p_Data, Nothing)
                    If v_TableName = "" Then
                        Throw New Exception("删除数据出错：在实体里都找不到查询的表名")
                    End If
                Else
                    v_TableName = p_TableName
                End If

                ' Refuses to run when there is nothing to delete rather than doing an empty
                ' update.
                If GetRowCountByState(p_Data.Tables(v_TableName), DataViewRowState.Deleted) = 0 Then
                    Throw New Exception("删除数据出错：找不到删除行")
                End If

                Dim v_DeleteCmd As SqlCommand
                v_DeleteCmd = DBMake.FunMakeDeleteCommand(GetClassInfoDataByTableName(p_Data, v_TableName), p_UseTimeStamp)
                v_SQL = v_DeleteCmd.CommandText
                v_DeleteCmd.CommandTimeout = Factory.CommandTimeOut
                v_DeleteCmd.Connection = CType(Connection, SqlConnection)

                With v_Adapter
                    .DeleteCommand = v_DeleteCmd
                    Me.BeginConnection()

                    If Not v_Trans Is Nothing Then
                        .DeleteCommand.Transaction = v_Trans
                    End If

                    ' Select with empty filter and sort and the Deleted state returns just those
                    ' rows; Update then runs DeleteCommand once per row.
                    .Update(p_Data.Tables(v_TableName).Select("", "", DataViewRowState.Deleted))
                End With
            Catch err As Exception
                Throw New Exception(v_SQL & vbCrLf & err.Message)
            End Try
        Finally
            CheckConnectionClose()
        End Try

        Return v_SQL
    End Function

    ''' <summary>
    ''' Mirror of DeleteData for rows in Added state; only InsertCommand is assigned, and only added
    ''' rows are passed to Update.
    ''' </summary>
    Public Function InsertData(ByVal p_Data As clsData, Optional ByVal p_TableName As String = "") As String Implements iDAL.InsertData
        Dim v_SQL As String = ""

        Try
            Try
                If p_Data Is Nothing Then
                    Throw New Exception("添加数据出错：实体没有实例化")
                End If

                '合成添加查询
                Dim v_TableName As String
                If p_TableName = "" Then
                    v_TableName = GetTableName(p_Data, Nothing)
                    If v_TableName = "" Then
                        Throw New Exception("添加数据出错：在实体里都找不到查询的表名")
                    End If
                Else
                    v_TableName = p_TableName
                End If

                ' Zero added rows is an error, not a no-op.
                If GetRowCountByState(p_Data.Tables(v_TableName), DataViewRowState.Added) = 0 Then
                    Throw New Exception("添加数据出错：找不到新增行")
                End If

                Dim v_InsertCmd As SqlCommand
                v_InsertCmd = DBMake.FunMakeInsertCommand(p_Data, GetClassInfoDataByTableName(p_Data, v_TableName))
                v_SQL = v_InsertCmd.CommandText
                v_InsertCmd.CommandTimeout = Factory.CommandTimeOut
                v_InsertCmd.Connection = CType(Connection, SqlConnection)

                With v_Adapter
                    .InsertCommand = v_InsertCmd
                    Me.BeginConnection()

                    If Not v_Trans Is Nothing Then
                        .InsertCommand.Transaction = v_Trans
                    End If

                    ' Only the added rows are sent, so any modified or deleted rows in the table
                    ' are left for a later call.
                    .Update(p_Data.Tables(v_TableName).Select("", "", DataViewRowState.Added))
                End With
            Catch err As Exception
                Throw New Exception(v_SQL & vbCrLf & err.Message)
            End Try
        Finally
            CheckConnectionClose()
        End Try

        Return v_SQL
    End Function

    ''' <summary>
    ''' Sends all pending changes of one table in a single Update, building only the insert, update
    ''' or delete command for which rows in that state exist. The return value joins their texts,
    ''' each preceded by " | ". For example added and deleted rows give " | &lt;insert text&gt; |
    ''' &lt;delete text&gt;".
    ''' </summary>
    Public Function UpdateData(ByVal p_Data As clsData, _
                               Optional ByVal p_UseTimeStamp As Boolean = False, _
                               Optional ByVal p_TableName As String = "") As String Implements iDAL.UpdateData
        Dim bolFlag As Boolean  '用于标识是否有需要更新的数据
        Dim v_SQL As String = ""

        Try
            Try
                If p_Data Is Nothing Then
                    Throw New Exception("更新数据出错：实体没有实例化")
                End If

                Dim v_TableName As String
                If p_TableName = "" Then
                    v_TableName = GetTableName(p_Data, Nothing)
                    If v_TableName = "" Then
                        Throw New Exception("更新数据出错：在实体里都找不到查询的表名")
                    End If
                Else
                    v_TableName = p_TableName
                End If


                Dim v_DDInfo As ZALRAVEX.DD.clsDDClassInfoData
                v_DDInfo = GetClassInfoDataByTableName(p_Data, v_TableName)

                '合成添加查询
                If GetRowCountByState(p_Data.Tables(v_TableName), DataViewRowState.Added) > 0 Then
                    Dim v_InsertCmd As SqlCommand
                    v_InsertCmd = DBMake.FunMakeInsertCommand(p_Data, v_DDInfo)
                    ' Starts the text with " | " so every later command text can be appended the
                    ' same way.
                    v_SQL = " | " & v_InsertCmd.CommandText
                    v_InsertCmd.CommandTimeout = Factory.CommandTimeOut
                    v_InsertCmd.Connection = CType(Connection, SqlConnection)

                    v_Adapter.InsertCommand = v_InsertCmd

                    bolFlag = True
                End If

                '合成更新查询
                If GetRowCountByState(p_Data.Tables(v_TableName), DataViewRowState.ModifiedCurrent) > 0 Then
                    Dim v_UpdateCmd As SqlCommand
                    ' Stamps the modified rows before the update command is built. Outside a
                    ' transaction, GetDBTime opens and closes the connection, and it is reopened
                    ' below.
                    Call SetUpdateDT(p_Data.Tables(v_TableName))
                    v_UpdateCmd = DBMake.FunMakeUpdateCommand(p_Data, v_DDInfo, p_UseTimeStamp)
                    v_SQL = v_SQL & " | " & v_UpdateCmd.CommandText
                    v_UpdateCmd.CommandTimeout = Factory.CommandTimeOut
                    v_UpdateCmd.Connection = CType(Connection, SqlConnection)

                    v_Adapter.UpdateCommand = v_UpdateCmd

                    bolFlag = True
                End If

                '合成删除查询
                If GetRowCountByState(p_Data.Tables(v_TableName), DataViewRowState.Deleted) > 0 Then
                    Dim v_DeleteCmd As SqlCommand
                    v_DeleteCmd = DBMake.FunMakeDeleteCommand(v_DDInfo, p_UseTimeStamp)
                    v_SQL = v_SQL & " | " & v_DeleteCmd.CommandText
                    v_DeleteCmd.CommandTimeout = Factory.CommandTimeOut
                    v_DeleteCmd.Connection = CType(Connection, SqlConnection)

                    v_Adapter.DeleteCommand = v_DeleteCmd

                    bolFlag = True
                End If

                ' Reached when the table has no added, modified or deleted rows.
                If Not bolFlag Then
                    Throw New Exception("更新数据出错：找不到添加、更新、删除行")
                End If

                '合成查询后,调用Update方法
                BeginConnection()
                With v_Adapter

                    ' Commands not rebuilt in this call may still hold ones assigned by an earlier
                    ' call on the shared adapter; Update calls a command only for rows in its
                    ' state, so those are not run here.
                    If Not (v_Trans Is Nothing) AndAlso .InsertCommand IsNot Nothing Then
                        .InsertCommand.Transaction = v_Trans
                    End If
                    If Not (v_Trans Is Nothing) AndAlso .UpdateCommand IsNot Nothing Then
                        .UpdateCommand.Transaction = v_Trans
                    End If
                    If Not (v_Trans Is Nothing) AndAlso .DeleteCommand IsNot Nothing Then
                        .DeleteCommand.Transaction = v_Trans
                    End If

                    ' Update walks the named table's changed rows and runs the matching command
                    ' for each.
                    .Update(p_Data, v_TableName)

                End With
            Catch err As Exception
                Throw New Exception(v_SQL & vbCrLf & err.Message)
            End Try
        Finally
            CheckConnectionClose()
        End Try

        Return v_SQL
    End Function

#Region "返回执行过程的SQL语句"
    ''' <summary>
    ''' Runs p_Proc as a stored procedure, filling p_DataSet when Mapping names tables and otherwise
    ''' running it as a non-query, then copies output values back into p_Proc.ProcParas. The return
    ''' value is a log text: "Procedure:" plus the name, then one line per parameter with its name
    ''' and input value. ProcParas must not be Nothing, since its Length is read.
    ''' </summary>
    Public Function ExecProcedure(ByVal p_Proc As clsProcedure, ByVal p_DataSet As DataSet) As String Implements iDAL.ExecProcedure
        Dim v_Para As SqlParameter
        Dim i As Integer
        Dim pentity As clsPara
        Dim v_ExecSql As String = ""

        Try
            Try

                If p_Proc Is Nothing Then
                    Throw New Exception("运行存储过程出错：存储过程对象没有实例化")
                End If

                ' The connection is attached only further down, after the parameter list and log
                ' text are built and Mapping is checked.
                Dim cmdExecute As New SqlCommand(p_Proc.ProcName)

                With cmdExecute
                    .CommandType = CommandType.StoredProcedure
                    ' The timeout comes from p_Proc, not from Factory.CommandTimeOut as in the
                    ' other methods.
                    .CommandTimeout = p_Proc.CommandTimeOut

                    For i = 0 To p_Proc.ProcParas.Length - 1
                        pentity = p_Proc.ProcParas(i)
                        v_Para = GetParameter(pentity)
                        .Parameters.Add(v_Para)
                        v_ExecSql = v_ExecSql & vbCrLf & _
                            "参数" & pentity.Name & ":" & _
                            IIf(pentity.Value Is Nothing, "", pentity.Value).ToString
                    Next


                    v_ExecSql = "Procedure:" & p_Proc.ProcName & v_ExecSql

                    ' Table mappings need a DataSet to fill, so a missing one is rejected before
                    ' the connection is opened.
                    If p_Proc.Mapping.Count > 0 AndAlso p_DataSet Is Nothing Then
                        Throw New Exception("运行存储过程出错：指定了Mapping,则接收实体就必须实例化")
                    End If

                    .Connection = CType(Connection, SqlConnection)
                    Me.BeginConnection()
                    If Not v_Trans Is Nothing Then
                        .Transaction = v_Trans
                    End If
                End With

                If p_Proc.Mapping.Count > 0 Then
                    Dim v_sqlAdapter As New SqlDataAdapter
                    With v_sqlAdapter
                        For i = 0 To p_Proc.Mapping.Count - 1
                            If i = 0 Then
                                .TableMappings.Add("Table", p_Proc.Mapping(i).ToString)
                            Else
                                .TableMappings.Add("Table" & i.ToString, p_Proc.Mapping(i).ToString)
                            End If
                        Next

                        .SelectCommand = cmdExecute
                        ' The connection is already open, so Fill leaves it open; result sets go
                        ' to the mapped names in order as "Table", "Table1" and so on.
                        .Fill(p_DataSet)
                    End With
                Else
                    cmdExecute.ExecuteNonQuery()
                End If

                '获取输出的参数
                For i = 0 To p_Proc.ProcParas.Length - 1
                    pentity = p_Proc.ProcParas(i)
                    ' Output values are read after Fill or ExecuteNonQuery has finished, which is
                    ' when SqlClient makes them available.
                    If pentity.Direction = ParameterDirection.InputOutput OrElse _
                       pentity.Direction = ParameterDirection.Output Then
                        ' A DBNull result leaves pentity.Value as it was; any other value is
                        ' stored as its string form through CStr.
                        If cmdExecute.Parameters(pentity.Name).Value IsNot DBNull.Value Then
                            pentity.Value = CStr(cmdExecute.Parameters(pentity.Name).Value)
                        End If
                    End If
                Next
                cmdExecute.Dispose()
            Catch err As Exception
                Throw New Exception(v_ExecSql & vbCrLf & err.Message)
            End Try
        Finally
            CheckConnectionClose()
        End Try

        Return v_ExecSql
    End Function
#End Region

    ''' <summary>
    ''' Builds only the WHERE text, without running it. Here metadata covers all fields, not just
    ''' database fields.
    ''' </summary>
    Public Function GetWhereSQL(ByVal p_Where As clsWhere, ByVal p_ClassName As String, ByVal p_TableName As String) As String Implements iDAL.GetWhereSQL
        Dim v_SQL As String = ""
        Dim v_DDInfo As ZALRAVEX.DD.clsDDClassInfoData
        Dim v_Data As New clsData

        v_Data.ClassName = p_ClassName

        ' An empty class or table name skips the metadata lookup and uses an empty
        ' clsDDClassInfoData.
        If p_ClassName = "" Or p_TableName = "" Then
            v_DDInfo = New ZALRAVEX.DD.clsDDClassInfoData(True)
        Else
            v_DDInfo = GetClassInfoDataByTableName(v_Data, p_TableName, False)
        End If

        v_SQL = DBMake.FunMakeWhere(p_Where, v_DDInfo)

        Return v_SQL
    End Function

    ''' <summary>
    ''' Builds the select p_Where would produce and runs it through CheckSQL. It returns an empty
    ''' string when that succeeds, otherwise a message; exceptions thrown while building come back
    ''' as the message instead of being rethrown.
    ''' </summary>
    Public Function CheckWhereSQL(ByVal p_Data As clsData, ByVal p_Where As clsWhere) As String Implements iDAL.CheckWhereSQL
        Dim v_ReturnMsg As String = ""
        Dim v_SQL As String = ""

        Try
            If p_Where Is Nothing Then
                Throw New Exception("检查查询实体出错：clsWhere实体没有实例化")
            End If

            Dim v_TableName As String
            v_TableName = GetTableName(p_Data, p_Where)
            If v_TableName = "" Then
                Throw New Exception("检查查询实体出错：在clsWhere实体和接收实体里都找不到查询的表名")
            End If

            '组合查询语句
            v_SQL = DBMake.FunMakeSelect(GetClassInfoDataByTableName(p_Data, v_TableName), p_Where, p_Data)
            If v_SQL <> "" AndAlso p_Where.TopNum = 0 Then
                ' Position 6 assumes the text starts with the six letters of "Select", 15 with
                ' "Select Distinct". For example "Select a from t" becomes "Select TOP 1  a from
                ' t", so the check reads at most one row; a TopNum of its own already limits it.
                v_SQL = v_SQL.Insert(If(v_SQL.StartsWith("Select Distinct "), 15, 6), " TOP 1 ")
            End If

            v_ReturnMsg = CheckSQL(v_SQL)

        Catch err As Exception
            ' Build failures return the SQL built so far followed by the error text.
            v_ReturnMsg = v_SQL & vbCrLf & err.Message
        End Try

        Return v_ReturnMsg
    End Function

    ''' <summary>
    ''' Runs a select only to see whether the server accepts it; the rows are discarded. A
    ''' successful select returns "". Text that does not start with select is returned as it is, and
    ''' empty text gets a fixed message.
    ''' </summary>
    Public Function CheckSQL(ByVal p_SQL As String) As String Implements iDAL.CheckSQL
        Dim v_ReturnMsg As String = ""

        Try
            ' With Option Compare Text this test ignores case, so "SELECT" and "Select" both pass.
            If Left(p_SQL, 6) = "select" Then
                Dim v_Para As New clsParaPackage
                v_Para.CommandText = p_SQL

                ' ExecSQLNonQuery is used so no DataSet is needed; any failure, including a
                ' connection failure, gives the same fixed message and the server's error text is
                ' dropped.
                Me.ExecSQLNonQuery(v_Para)
            Else
                If p_SQL = "" Then
                    v_ReturnMsg = "组合数据为空！"
                Else
                    v_ReturnMsg = p_SQL
                End If
            End If

        Catch err As Exception
            v_ReturnMsg = "组合条件有错！"
        End Try

        Return v_ReturnMsg
    End Function

    ''' <summary>
    ''' Starts a transaction only if none is open; a second call while one is pending does nothing
    ''' and does not nest.
    ''' </summary>
    Public Sub BeginTrans() Implements iDAL.BeginTrans
        If v_Trans Is Nothing Then
            BeginConnection()
            v_Trans = CType(Connection, SqlConnection).BeginTransaction()
        End If
    End Sub

    ''' <summary>
    ''' The transaction is cleared in Finally so that a failed Commit still leaves the instance
    ''' ready for a new BeginTrans. The connection is closed either way.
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
    ''' Same clean-up order as CommitTrans: roll back, dispose, clear, then close the connection.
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
    ''' Tries p_ConnectionStr on a separate connection, leaving this instance's Connection
    ''' unchanged; it returns "" on success or the error message on failure.
    ''' </summary>
    Public Function TestConnection(ByVal p_ConnectionStr As String) As String Implements iDAL.TestConnection
        Dim v_ReturnMsg As String = ""

        Try
            Dim Conn As New SqlConnection(p_ConnectionStr)
            Conn.Open()
            Conn.Close()
        Catch err As Exception
            Return err.Message
        End Try

        Return v_ReturnMsg
    End Function

    ''' <summary>
    ''' Opens the lazily created Connection unless it is already open, so calling it again in a row
    ''' is harmless. Failures are rethrown with a message that tells an empty connection string
    ''' apart from other errors.
    ''' </summary>
    Public Sub BeginConnection() Implements iDAL.BeginConnection
        If Connection.State <> ConnectionState.Open Then
            Try
                Connection.Open()
            Catch err As Exception
                If Connection.ConnectionString = "" Then
                    Throw New Exception("无法连接数据库：连接字符串为空！")
                Else
                    Throw New Exception("无法连接数据库：" & err.Message)
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Closes only an open connection; the connection object is kept and reopened by the next
    ''' BeginConnection.
    ''' </summary>
    Public Sub CloseConnection() Implements iDAL.CloseConnection
        If Not Connection Is Nothing Then
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' A SqlTransaction lives on its connection, so closing while v_Trans is set would lose the
    ''' pending work; every operation calls this in Finally instead of CloseConnection.
    ''' </summary>
    Private Sub CheckConnectionClose()
        If v_Trans Is Nothing Then
            Me.CloseConnection()
        End If
    End Sub

#Region "已经实现的获取查询所需对象函数"
    ''' <summary>
    ''' Returns the TableName of the first table in p_Data, or "" when p_Data is Nothing or has no
    ''' tables; p_Where is not read.
    ''' </summary>
    Private Shared Function GetTableName(ByVal p_Data As clsData, ByVal p_Where As clsWhere) As String
        '检查查询的表名
        Dim v_TableName As String = ""

        Try
            If v_TableName = "" Then
                If Not p_Data Is Nothing Then
                    If p_Data.Tables.Count > 0 Then
                        v_TableName = p_Data.Tables(0).TableName
                    End If
                End If
            End If

        Catch err As Exception
            Throw err
        End Try

        Return v_TableName
    End Function

    ''' <summary>
    ''' Builds a reader for zdDDClassInfo metadata. With no class and no table name it reads every
    ''' row. Otherwise it filters by class and table through parameters, with If() turning a Nothing
    ''' name into "". p_OnlyDBField limits rows to IsDBField=1, and p_IsSelect also lets in rows
    ''' whose FieldName contains a space. The connection is left for the caller to attach.
    ''' </summary>
    Private Shared Function GetAdapter(ByVal p_ClassName As String, ByVal p_TableName As String, ByVal p_OnlyDBField As Boolean, Optional ByVal p_IsSelect As Boolean = False) As SqlDataAdapter
        Dim v_Adapter As SqlDataAdapter

        v_Adapter = New SqlDataAdapter
        v_Adapter.SelectCommand = New SqlCommand()
        Dim v_SQL As String
        If p_ClassName = "" And p_TableName = "" Then
            v_SQL = SQL_SELECT_DDCLASSINFO
        Else
            v_SQL = "Select * from zdDDClassInfo Where ClassName=@ClassName" & _
                       " and TableName=@TableName "
            v_Adapter.SelectCommand.Parameters.AddWithValue("@ClassName", If(p_ClassName, ""))
            v_Adapter.SelectCommand.Parameters.AddWithValue("@TableName", If(p_TableName, ""))
            If p_OnlyDBField Then
                If p_IsSelect Then
                    v_SQL = v_SQL & " and (IsDBField=" & 1 & " or charindex(' ',FieldName)>0)"
                Else
                    v_SQL = v_SQL & " and IsDBField=" & 1
                End If
            End If
        End If

        v_Adapter.SelectCommand.CommandText = v_SQL
        v_Adapter.SelectCommand.CommandType = CommandType.Text
        v_Adapter.SelectCommand.CommandTimeout = Factory.CommandTimeOut
        ' Maps the result set to the table named zdDDClassInfo, which the callers then read by
        ' that name.
        v_Adapter.TableMappings.Add("Table", "zdDDClassInfo")

        Return v_Adapter
    End Function

    ''' <summary>
    ''' Gets the field metadata for p_TableName in p_Data.ClassName. Names accepted by
    ''' clsSysTable.IsSysTable are answered by clsSysTable without the database. Otherwise rows are
    ''' read from zdDDClassInfo on a separate connection, outside any open transaction. No rows is
    ''' an error, and the result's QueryTableName is set to p_TableName.
    ''' </summary>
    Private Function GetClassInfoDataByTableName(ByVal p_Data As clsData, ByVal p_TableName As String, Optional ByVal p_OnlyDBField As Boolean = True _
                                       , Optional ByVal p_IsSelect As Boolean = False) As ZALRAVEX.DD.clsDDClassInfoData
        Dim v_Adapter As SqlDataAdapter = Nothing
        Dim v_Connection As SqlConnection = Nothing

        Try
            If clsSysTable.IsSysTable(p_TableName) Then
                Dim v_DDInfo As ZALRAVEX.DD.clsDDClassInfoData
                v_DDInfo = clsSysTable.GetClassInfoDataByTableName(p_Data, p_TableName)
                Return v_DDInfo
            End If

            GetClassInfoDataByTableName = New ZALRAVEX.DD.clsDDClassInfoData(True)

            v_Connection = New SqlConnection(ConnectionStr)
            v_Adapter = GetAdapter(p_Data.ClassName, p_TableName, p_OnlyDBField, p_IsSelect)
            v_Adapter.SelectCommand.Connection = v_Connection

            v_Connection.Open()
            v_Adapter.Fill(GetClassInfoDataByTableName)
            v_Adapter.SelectCommand.Dispose()
            If Not v_Connection Is Nothing Then
                v_Connection.Close()
            End If

            ' An empty result means the class and table pair, or the IsDBField filter, matched
            ' nothing; the message names the class and the table.
            If GetClassInfoDataByTableName.Tables("zdDDClassInfo").Rows.Count = 0 Then
                Throw New Exception("[类" & p_Data.ClassName & "的表" & p_TableName & "]在zdDDClassInfo里找不到信息")
            End If
            GetClassInfoDataByTableName.QueryTableName = p_TableName

            Return GetClassInfoDataByTableName
        Catch err As Exception
            Throw err
        Finally
            If Not v_Connection Is Nothing Then
                If v_Connection.State = ConnectionState.Open Then
                    v_Connection.Close()
                End If
            End If

            If Not v_Adapter Is Nothing Then
                v_Adapter.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' When the table has a column named clsDBMake.UpdateDTFieldName, every row in ModifiedCurrent
    ''' state gets the database server time in that column, so the update command sends it. Tables
    ''' without that column are left as they are.
    ''' </summary>
    Private Sub SetUpdateDT(ByVal p_Table As DataTable)
        Dim i As Integer
        Dim bolFlag As Boolean = False
        For i = 0 To p_Table.Columns.Count - 1
            ' Option Compare Text makes this column-name match ignore case.
            If p_Table.Columns(i).ColumnName = clsDBMake.UpdateDTFieldName Then
                bolFlag = True
                Exit For
            End If
        Next

        If bolFlag Then
            ' GetDBTime swallows errors and then gives the default Date value, which would be
            ' written into the rows.
            Dim v_Time As Date = Me.GetDBTime()
            Dim v_DV As DataView
            v_DV = New DataView(p_Table)
            v_DV.RowStateFilter = DataViewRowState.ModifiedCurrent
            For i = 0 To v_DV.Count - 1
                v_DV(i)(clsDBMake.UpdateDTFieldName) = v_Time
            Next
        End If
    End Sub
#End Region

#Region "SqlClient Parameter"
    '从ProPara中获取查询时所需的Parameter
    Private Function GetParameter(ByVal p_ProPara As clsPara) As SqlParameter

        ' Copies a clsPara into a SqlParameter: a Nothing value becomes DBNull, and the size and
        ' direction are copied.
        Dim v_Para As New SqlParameter(p_ProPara.Name, GetDBType(p_ProPara.DBType))

        If Not p_ProPara.Value Is Nothing Then
            v_Para.Value = p_ProPara.Value
        Else
            v_Para.Value = DBNull.Value
        End If

        v_Para.Size = p_ProPara.Size
        v_Para.Direction = p_ProPara.Direction

        ' A negative size means unspecified. Output and InputOutput parameters get 8000 so
        ' SqlClient has a buffer for the returned value. Input parameters get 0, which lets
        ' SqlClient infer the size from the value.
        If v_Para.Size < 0 Then
            If v_Para.Direction = ParameterDirection.InputOutput OrElse _
                v_Para.Direction = ParameterDirection.Output Then
                v_Para.Size = 8000
            Else
                v_Para.Size = 0
            End If
        End If

        Return v_Para
    End Function

    ''' <summary>
    ''' Maps MyDBType to SqlDbType; Number becomes Decimal.
    ''' </summary>
    Private Function GetDBType(ByVal p_Type As MyDBType) As SqlDbType
        Select Case p_Type
            Case MyDBType.Datetime
                Return SqlDbType.DateTime
            Case MyDBType.Image
                Return SqlDbType.Image
            Case MyDBType.Int
                Return SqlDbType.Int
            Case MyDBType.Number
                Return SqlDbType.Decimal
            Case MyDBType.nVarChar
                Return SqlDbType.NVarChar
            Case MyDBType.Text
                Return SqlDbType.Text
            ' Any MyDBType not listed above is sent as VarChar.
            Case Else
                Return SqlDbType.VarChar
        End Select
    End Function
#End Region

    ''' <summary>
    ''' Counts the rows whose state matches p_State through a DataView filter; ModifiedCurrent
    ''' counts each modified row once.
    ''' </summary>
    Private Function GetRowCountByState(ByVal p_Table As DataTable, ByVal p_State As DataViewRowState) As Integer

        Dim v_DV As DataView
        v_DV = New DataView(p_Table)
        v_DV.RowStateFilter = p_State

        GetRowCountByState = v_DV.Count
    End Function

End Class
