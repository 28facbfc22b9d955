' Gives the rest of the program one OLE DB data-access object for an Access-style database,
' implementing iDAL: it runs raw SQL and stored procedures, loads and counts rows into clsData
' sets, and writes Added, Modified and Deleted rows back through a shared data adapter. Statements
' are built by the shared clsAccessMake from column metadata that GetClassInfoDataByTableName
' reads from the zdDDClassInfo table over a separate short-lived connection. The query and update
' methods open the instance connection through BeginConnection, attach v_Trans when one is active,
' and end in CheckConnectionClose, which closes the connection only when no transaction is open.
' Callers that need several steps to succeed or fail together call BeginTrans first and finish
' with CommitTrans or RollbackTrans, and most methods rethrow errors with the generated SQL at the
' start of the message. With Option Compare Text, every = and <> string comparison in the class
' ignores case.
Option Compare Text
Option Explicit On 

Imports System.Data.OleDb
Imports System.Text
Imports ZALRAVEX.Query
Imports ZALRAVEX.DD

''' <summary>
''' One instance owns one connection and at most one open transaction, so all methods called on the
''' same instance share that state; Dispose closes the connection and releases the adapter.
''' </summary>
Friend Class clsAccessDAL
    Implements IDisposable
    Implements iDAL

#Region "Var"
    ''' <summary>
    ''' Shared by LoadData, LoadDataSimpleTable, LoadTableBySelectField, DeleteData, InsertData and
    ''' UpdateData; each of them overwrites the select, insert, update or delete command it needs
    ''' before running it.
    ''' </summary>
    Private v_Adapter As New OleDb.OleDbDataAdapter
    ''' <summary>
    ''' Set only by BeginTrans and cleared by CommitTrans or RollbackTrans; while it is not Nothing,
    ''' each command run on the instance connection gets it as its Transaction and
    ''' CheckConnectionClose leaves the connection open.
    ''' </summary>
    Private v_Trans As System.Data.OleDb.OleDbTransaction
#End Region

#Region "Const"
    ''' <summary>
    ''' Now() is evaluated by the database engine, so GetDBTime reports the engine's clock rather
    ''' than the caller's.
    ''' </summary>
    Private Const SQL_DATETIME As String = "select Now()"
    ''' <summary>
    ''' Reads every metadata row; GetAdapter uses it when neither a class name nor a table name is
    ''' given.
    ''' </summary>
    Private Const SQL_SELECT_DDCLASSINFO As String = "Select * from zdDDClassInfo"
    Private Const PARA_CURSOR_NAME As String = "Cur_Return"
#End Region

#Region "Var"
    Private Shared _DBMake As clsAccessMake

    ''' <summary>
    ''' Created on first use and then held in a Shared field, so one builder serves every instance
    ''' of the class.
    ''' </summary>
    Private Shared ReadOnly Property DBMake() As clsAccessMake
        Get
            If _DBMake Is Nothing Then
                _DBMake = New clsAccessMake()
            End If
            Return _DBMake
        End Get
    End Property

    ''' <summary>
    ''' Process-wide fallback used by any instance whose own ConnectionStr is empty.
    ''' </summary>
    Friend Shared Property DefaultConnectionStr() As String
        Get
            Return _DefaultConnectionStr
        End Get
        Set(ByVal value As String)
            _DefaultConnectionStr = value
        End Set
    End Property

    Private Shared _DefaultConnectionStr As String
    Private _ConnectionStr As String
    Private v_Connection As OleDb.OleDbConnection

    Public Property ConnectionStr() As String Implements iDAL.ConnectionStr
        Get
            ' Because Nothing compares equal to "" in Visual Basic, an instance whose
            ' ConnectionStr was never set also gets DefaultConnectionStr. The value is read only
            ' when the connection is first created, so changing either string later does not
            ' affect a connection that already exists.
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

    Public Property Connection() As System.Data.IDbConnection Implements iDAL.Connection
        Get
            ' The connection is created lazily from ConnectionStr and kept for the life of the
            ' instance; it is not opened here. Assigning Nothing through the setter makes the next
            ' read build a fresh one.
            If v_Connection Is Nothing Then
                v_Connection = New System.Data.OleDb.OleDbConnection(ConnectionStr)
            End If
            Return v_Connection
        End Get
        Set(ByVal value As System.Data.IDbConnection)
            ' Only an OleDbConnection can be assigned; any other IDbConnection makes DirectCast
            ' throw InvalidCastException.
            v_Connection = DirectCast(value, System.Data.OleDb.OleDbConnection)
        End Set
    End Property
#End Region
#Region "Destructor and Distory"
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Only the explicit Dispose path releases anything; a call with disposing False returns at
        ' once.
        If Not disposing Then Exit Sub
        ' Unlike CheckConnectionClose, this closes the connection even while v_Trans is set, so
        ' disposing in the middle of a transaction ends its connection.
        Me.CloseConnection()
        If Not (Me.v_Adapter Is Nothing) Then
            If Not (Me.v_Adapter.SelectCommand Is Nothing) Then
                If Not (Me.Connection Is Nothing) Then
                    Me.Connection.Close()
                    Me.Connection = Nothing
                End If
                Me.v_Adapter.SelectCommand.Dispose()
            End If
            Me.v_Adapter.Dispose()
            Me.v_Adapter = Nothing
        End If
    End Sub

#End Region

#Region "Public Function"
#Region "基础数据选择函数"
    ''' <summary>
    ''' 执行SQL语句查询记录返回DataSet
    ''' </summary>
    ''' <param name="p_DataPara">clsParaPackage[In]：参数类</param>
    ''' <param name="p_Data">DataSet[In]：接收结果集DataSet</param>
    ''' <returns>执行的最后一条Sql语句,用于错行时生成Log文件</returns>
    ''' <history>
    '''		2003-7-16 19:31:11	Create
    '''</history>
    Public Function ExecSQL(ByVal p_DataPara As clsParaPackage, ByVal p_Data As DataSet) As String Implements iDAL.ExecSQL
        ' Runs caller-supplied SQL with parameters and fills p_Data through a new adapter built
        ' for this call, so v_Adapter and its mappings are not touched. The returned string is for
        ' the caller's log.
        Dim strSQL As String = ""
        Try
            Try
                strSQL = p_DataPara.CommandText
                ' The command below is built from p_DataPara.CommandText as given; the FormatSQL
                ' result only goes into the return value and the error message.
                strSQL = Me.FormatSQL(strSQL)
                Dim MyCommand As New OleDb.OleDbDataAdapter(p_DataPara.CommandText, CType(Connection, OleDb.OleDbConnection))
                With MyCommand
                    .SelectCommand.CommandType = System.Data.CommandType.Text
                    .SelectCommand.CommandTimeout = Factory.CommandTimeOut
                    Dim I As Integer
                    If Not (p_DataPara.Mapping Is Nothing) Then
                        ' The adapter names result sets Table, Table1, Table2 and so on, so the
                        ' I-th mapping names the I-th result set. Example: a Mapping of "Orders"
                        ' and "Lines" sends the first result set to table Orders and the second to
                        ' Lines.
                        For I = 0 To p_DataPara.Mapping.Count - 1
                            If I = 0 Then
                                .TableMappings.Add("Table", p_DataPara.Mapping.Item(I))
                            Else
                                .TableMappings.Add("Table" & I.ToString(), p_DataPara.Mapping.Item(I))
                            End If
                        Next
                    End If
                    If Not (p_DataPara.ParaList Is Nothing) Then
                        ' OLE DB text commands bind parameters by position to ? markers, so
                        ' ParaList must follow the order of the markers in the SQL; the names are
                        ' not used for matching.
                        For I = 0 To p_DataPara.ParaList.Length - 1
                            Dim MyPara As System.Data.OleDb.OleDbParameter
                            MyPara = Me.GetParameter(p_DataPara.ParaList(I))
                            .SelectCommand.Parameters.Add(MyPara)
                        Next
                    End If
                    ' Opening here means Fill finds the connection already open and leaves it
                    ' open; the Finally block then closes it unless a transaction is active,
                    ' whether or not the statement succeeded.
                    BeginConnection()
                    If Not (v_Trans Is Nothing) Then
                        .SelectCommand.Transaction = v_Trans
                    End If
                    .Fill(p_Data)
                    .SelectCommand.Dispose()
                End With
                Return strSQL
            Catch MyException As Exception
                ' The new exception's message is the SQL text, a line break, then the original
                ' message, so a log shows which statement failed.
                Throw New Exception(strSQL & vbCrLf & MyException.Message)
            End Try
        Finally
            CheckConnectionClose()
        End Try
    End Function

    ''' <summary>
    ''' 执行不返回结果集的SQL语句
    ''' </summary>
    ''' <param name="p_DataPara"></param>
    ''' <returns>执行的最后一条Sql语句,用于错行时生成Log文件</returns>
    ''' <remarks></remarks>
    Public Function ExecSQLNonQuery(ByVal p_DataPara As clsParaPackage) As String Implements iDAL.ExecSQLNonQuery
        Dim strSQL As String = ""
        Try
            Try
                strSQL = p_DataPara.CommandText
                strSQL = Me.FormatSQL(strSQL)
                ' Same flow as ExecSQL but for statements that return no rows; the affected-row
                ' count from ExecuteNonQuery is discarded.
                Dim MyCommand As OleDbCommand = New OleDbCommand(p_DataPara.CommandText, Connection)
                With MyCommand
                    .CommandType = System.Data.CommandType.Text
                    .CommandTimeout = Factory.CommandTimeOut
                    Dim I As Integer
                    If Not (p_DataPara.ParaList Is Nothing) Then
                        For I = 0 To p_DataPara.ParaList.Length - 1
                            Dim myPara As OleDb.OleDbParameter
                            myPara = Me.GetParameter(p_DataPara.ParaList(I))
                            .Parameters.Add(myPara)
                        Next
                    End If
                    BeginConnection()
                    If Not (v_Trans Is Nothing) Then
                        .Transaction = v_Trans
                    End If
                    .ExecuteNonQuery()
                End With
                Return strSQL
            Catch MyException As Exception
                Throw New Exception(strSQL & vbCrLf & MyException.Message)
            End Try
        Finally
            CheckConnectionClose()
        End Try
    End Function

    ''' <summary>
    ''' 得到数据库服务器的当前时间
    ''' </summary>
    ''' <returns>datetime[Out]：数据库服务器的当前时间</returns>
    ''' <history>
    '''		2003-7-16 21:27:56	Create
    '''</history>
    Public Function GetDBTime() As DateTime Implements iDAL.GetDBTime
        ' SetUpdateDT relies on this to stamp modified rows. Any failure, including one while
        ' opening the connection, is swallowed and yields the default DateTime value
        ' (DateTime.MinValue) instead of an exception.
        Try
            Dim MyCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand(SQL_DATETIME, Me.Connection)
            With MyCommand
                .CommandType = System.Data.CommandType.Text
                BeginConnection()
                If Not (Me.v_Trans Is Nothing) Then
                    .Transaction = Me.v_Trans
                End If
                ' ExecuteScalar returns the first column of the first row; if it cannot be
                ' converted to a date, CType throws and the Catch returns the default value.
                Return CType(.ExecuteScalar(), DateTime)
            End With
        Catch MyException As Exception
            'NOTE:20060814 Add:这种情况不应该出错,如果是连接失败会在操作后台数据库之前抛出异常的
            Return New DateTime
        Finally
            CheckConnectionClose()
        End Try
    End Function

    ''' <summary>
    ''' 执行行数统计查询SQL并返回统计结果
    ''' </summary>
    ''' <param name="p_Where">clsWhere[In]：查询条件</param>
    ''' <param name="p_ReturnData">XSData[Out]：返回实体</param>
    ''' <param name="p_TableName">String[In]：要查询的表名，如果是Join多表查询则传Join后的临时表名</param>
    ''' <returns>String[Out]：生成的查询SQL</returns>
    ''' <history>
    '''		2003-7-21 15:57:38	Create
    '''</history>
    Public Function GetRowCount(ByVal p_Where As clsWhere, ByVal p_ReturnData As clsData, _
        Optional ByVal p_TableName As String = "") As String Implements iDAL.GetRowCount
        Dim strSQL As String = ""
        Try
            Try
                ' Builds the select for the table from its metadata, then replaces its column list
                ' with Count(*) and stores the count as text in p_ReturnData.ReturnValue; no rows
                ' are loaded into p_ReturnData.
                If p_ReturnData Is Nothing Then
                    Throw New Exception("查询数据出错：接收实体没有实例化")
                End If
                If p_Where Is Nothing Then
                    p_Where = New clsWhere
                End If
                Dim strTableName As String
                If p_TableName = "" Then
                    strTableName = GetTableName(p_ReturnData, p_Where)
                    If strTableName = "" Then
                        Throw New Exception("查询数据出错：在clsWhere实体和接收实体里都找不到查询的表名")
                    End If
                Else
                    strTableName = p_TableName
                End If
                strSQL = Me.DBMake.FunMakeSelect(Me.GetClassInfoDataByTableName(p_ReturnData, strTableName), _
                    p_Where, p_ReturnData)
                strSQL = FormatSQL(strSQL)
                ' Everything before the first " FROM" is replaced. Example: "select a, b from t
                ' where x=1" becomes "Select Count(*)  from t where x=1". If the text has no "
                ' FROM", IndexOf gives -1, Substring throws, and the caller gets the wrapped
                ' exception.
                Dim Index As Integer = strSQL.ToUpper().IndexOf(" FROM")
                strSQL = "Select Count(*) " & strSQL.Substring(Index)
                Dim MyCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand(strSQL, Me.Connection)
                With MyCommand
                    .CommandType = System.Data.CommandType.Text
                    BeginConnection()
                    If Not (Me.v_Trans Is Nothing) Then
                        .Transaction = Me.v_Trans
                    End If
                    ' The single count value is turned into text, such as "42".
                    p_ReturnData.ReturnValue = .ExecuteScalar().ToString()
                End With
            Catch MyException As Exception
                Throw New Exception(strSQL & vbCrLf & MyException.Message)
            End Try
            Return strSQL
        Finally
            CheckConnectionClose()
        End Try
    End Function

    ''' <summary>
    ''' 加载DDClassInfo实体
    ''' </summary>
    ''' <returns>clsDDClassInfoData[Out]：加载的结果DDClassInfo实体</returns>
    ''' <history>
    '''     20060814    Create
    '''</history>
    Public Function LoadDDClassInfoData() As DD.clsDDClassInfoData Implements iDAL.LoadDDClassInfoData
        Dim MyAdapter As OleDb.OleDbDataAdapter
        Dim MyConnection As OleDb.OleDbConnection
        Try
            ' Reads the whole zdDDClassInfo table over its own connection built from
            ' ConnectionStr, so it neither uses the instance connection nor joins an open
            ' transaction.
            Dim MyReturnData As New ZALRAVEX.DD.clsDDClassInfoData
            MyConnection = New OleDbConnection(ConnectionStr)
            '暂时保留IsSelect参数
            MyAdapter = Me.GetAdapter("", "", True, False)
            MyAdapter.SelectCommand.Connection = MyConnection
            MyConnection.Open()
            MyAdapter.Fill(MyReturnData)
            MyAdapter.SelectCommand.Dispose()
            If Not (MyConnection Is Nothing) Then
                MyConnection.Close()
            End If
            Return MyReturnData
        Catch MyException As Exception
            Throw MyException
        Finally
            If Not (MyConnection Is Nothing) Then
                If MyConnection.State = ConnectionState.Open Then
                    MyConnection.Close()
                End If
            End If
            If Not (MyAdapter Is Nothing) Then
                MyAdapter.Dispose()
            End If
        End Try
    End Function

    Public Function LoadData(ByVal p_Where As clsWhere, ByVal p_Data As clsData, _
        Optional ByVal p_TableName As String = "") As String Implements iDAL.LoadData
        ' Resolves the table name, builds a select from the table's metadata, runs it through
        ' FormatSQL and replaces the rows of the mapped table in p_Data with the result.
        Dim strSQL As String = ""
        Dim strTableName As String
        Try
            If p_Data Is Nothing Then
                Throw New Exception("查询数据出错：接收实体没有实例化")
            End If
            strTableName = p_TableName
            If strTableName = "" Then
                ' An explicit p_TableName wins; otherwise the name comes from the first table in
                ' p_Data.
                strTableName = Me.GetTableName(p_Data, p_Where)
            End If
            If strTableName = "" Then
                Throw New Exception("查询数据出错：在clsWhere实体和接收实体里都找不到查询的表名")
            End If
            If p_Where Is Nothing Then
                p_Where = New clsWhere
            End If
            ' The mapping name decides which DataTable in p_Data receives the rows; it defaults to
            ' the query table and, being written onto p_Where, stays set for later calls that
            ' reuse the same object.
            If p_Where.MappingName = "" Then
                p_Where.MappingName = strTableName
            End If
            ' Passing True for p_IsSelect widens the metadata filter so rows whose FieldName
            ' contains a space are read along with the IsDBField rows.
            strSQL = Me.DBMake.FunMakeSelect(Me.GetClassInfoDataByTableName(p_Data, strTableName, True, True), _
                p_Where, p_Data)
            strSQL = FormatSQL(strSQL)
            ' Old rows are removed first, so the table holds only this query's result. If p_Data
            ' has no table named MappingName, Tables returns Nothing and this line throws, which
            ' is reported together with the SQL.
            p_Data.Tables(p_Where.MappingName).Rows.Clear()
            With (Me.v_Adapter)
                .TableMappings.Clear()
                ' Only the first result set is mapped; earlier mappings are cleared so a previous
                ' call's target table is not reused.
                .TableMappings.Add("Table", p_Where.MappingName)
                .SelectCommand = New OleDbCommand(strSQL, Connection)
                .SelectCommand.CommandTimeout = Factory.CommandTimeOut
                BeginConnection()
                If Not (Me.v_Trans Is Nothing) Then
                    .SelectCommand.Transaction = Me.v_Trans
                End If
                ' Fill writes into p_Data.Tables(MappingName) through the mapping above and
                ' accepts the new rows, so they arrive in the Unchanged state.
                .Fill(p_Data)
                .SelectCommand.Dispose()
            End With
        Catch MyException As Exception
            Throw New Exception(strSQL & vbCrLf & MyException.Message)
        Finally
            Me.CheckConnectionClose()
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' 加载DataSet不包括连接(与0封包的区别：此处不允许加载连接表的数据)
    ''' </summary>
    ''' <param name="p_Where">clsWhere[In]：加载的查询条件</param>
    ''' <param name="p_ReturnData">DataSet[Out]：加载的结果DataSet</param>
    ''' <param name="p_TableName">String[In]:查询Table的名称</param>
    ''' <returns>String[Out]:生成并且加载的查询SQL语句</returns>
    ''' <remarks></remarks>
    ''' <history>
    '''     2006/08/21  Create
    ''' </history>
    Public Function LoadDataSimpleTable(ByVal p_Where As clsWhere, _
               ByVal p_ReturnData As clsData, _
               Optional ByVal p_TableName As String = "") As String Implements iDAL.LoadDataSimpleTable
        Dim strSQL As String = ""
        Try
            If p_ReturnData Is Nothing Then
                Throw New Exception("查询数据出错：接收实体没有实例化")
            End If
            Dim strTableName As String
            If p_TableName = "" Then
                strTableName = Me.GetTableName(p_ReturnData, p_Where)
                If strTableName = "" Then
                    Throw New Exception("查询数据出错：在clsWhere实体和接收实体里都找不到查询的表名")
                End If
            Else
                strTableName = p_TableName
            End If
            If p_Where Is Nothing Then
                p_Where = New clsWhere
            End If
            If p_Where.MappingName = "" Then
                p_Where.MappingName = strTableName
            End If
            ' The metadata is loaded with the default flags and then pruned below, so only the
            ' table's own columns reach FunMakeSelect.
            Dim MyDD As ZALRAVEX.DD.clsDDClassInfoData = GetClassInfoDataByTableName(p_ReturnData, strTableName)
            Dim MyTable As DataTable = MyDD.MainTable
            Dim intI As Integer
            ' Rows with a non-empty LinkTableName are dropped; a DBNull value reads as "" and is
            ' kept. The loop runs backwards so the indexes of rows not yet visited stay valid
            ' while rows are deleted.
            For intI = MyTable.Rows.Count - 1 To 0 Step -1
                If MyTable.Rows(intI).Item("LinkTableName").ToString() <> "" Then
                    MyTable.Rows(intI).Delete()
                End If
            Next
            ' AcceptChanges turns the rows marked Deleted into real removals, so FunMakeSelect
            ' iterates only the remaining rows.
            MyTable.AcceptChanges()
            strSQL = Me.DBMake.FunMakeSelect(MyDD, _
                p_Where, p_ReturnData)
            p_ReturnData.Tables(p_Where.MappingName).Rows.Clear()
            With (v_Adapter)

                .TableMappings.Clear()
                .TableMappings.Add("Table", p_Where.MappingName)
                .SelectCommand = New OleDbCommand(strSQL, Me.Connection)
                BeginConnection()
                If Not (Me.v_Trans Is Nothing) Then
                    .SelectCommand.Transaction = Me.v_Trans
                End If
                .Fill(p_ReturnData)
                .SelectCommand.Dispose()
            End With
        Catch MyException As Exception
            Throw New Exception(strSQL & vbCrLf & MyException.Message)
        Finally
            CheckConnectionClose()
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' 部分字段加载DataTable
    ''' </summary>
    ''' <param name="p_Where">clsWhere[In]：加载的查询条件(为空代表加载所有数据)</param>
    ''' <param name="p_ReturnTable">DataTable[Out]：加载的结果DataTable</param>
    ''' <returns>String[Out]:生成并且加载的查询SQL语句</returns>
    ''' <remarks>部分字段加载->加载DataTable</remarks>
    ''' <history>
    '''     2005/01/05  Create
    '''</history>
    Public Function LoadTableBySelectField(ByVal p_Where As clsWhere, _
        ByVal p_ReturnTable As DataTable, _
        ByVal p_ClassName As String, ByVal p_TableName As String) As String Implements iDAL.LoadTableBySelectField
        Dim strSQL As String = ""
        Try
            'NOTE:20060814 Add:先加上DataSet,再加上DataTable
            Dim MyReturnData As New clsData
            ' The caller's table is renamed to p_TableName and keeps that name after the call.
            p_ReturnTable.TableName = p_TableName
            MyReturnData.Tables.Add(p_ReturnTable)
            MyReturnData.ClassName = p_ClassName
            ' p_Where is read here without a Nothing check, so callers must pass an instance; an
            ' empty MappingName defaults to the table name so the fill lands in p_ReturnTable.
            If p_Where.MappingName = "" Then
                p_Where.MappingName = p_TableName
            End If
            'NOTE:20060814 Modify:修改函数的参数个数
            Dim MyDD As ZALRAVEX.DD.clsDDClassInfoData = Me.GetClassInfoDataByTableName(MyReturnData, p_TableName)
            strSQL = Me.DBMake.FunMakeSelect(MyDD, _
                p_Where, MyReturnData)
            With (Me.v_Adapter)
                .TableMappings.Clear()
                .TableMappings.Add("Table", p_Where.MappingName)
                .SelectCommand = New OleDbCommand(strSQL, Me.Connection)
                .SelectCommand.CommandTimeout = Factory.CommandTimeOut
                BeginConnection()
                If Not (Me.v_Trans Is Nothing) Then
                    .SelectCommand.Transaction = Me.v_Trans
                End If
                ' Unlike LoadData, rows already in the table are not cleared first; Fill adds the
                ' result to what the table already holds.
                .Fill(MyReturnData)
                .SelectCommand.Dispose()
            End With
            ' A DataTable can belong to only one DataSet at a time, so it is detached here to
            ' leave the caller free to add it elsewhere.
            MyReturnData.Tables.Remove(p_ReturnTable)
        Catch MyException As Exception
            Throw New Exception(strSQL & vbCrLf & MyException.Message)
        Finally
            Me.CheckConnectionClose()
        End Try
        Return strSQL
    End Function
#End Region

#Region "基础数据删除函数"
    ''' <summary>
    ''' 依据SQL语句挡着进行删除
    ''' </summary>
    ''' <param name="p_Data">S_Data[In]：需要删除的实体</param>
    ''' <param name="p_Where">S_Where[In]：清除数据的条件</param>
    ''' <returns>执行的最后一条Sql语句,用于错行时生成Log文件</returns>
    ''' <history>
    '''		2003-7-16 19:31:46	Create
    '''</history>
    Public Function DeleteDataBySQL(ByVal p_Data As clsData, ByVal p_Where As clsWhere, _
                                    Optional ByVal p_TableName As String = "") As String Implements iDAL.DeleteDataBySQL
        ' Deletes directly in the database with a DELETE built from p_Where and the table
        ' metadata; the rows held in p_Data are not read or changed, p_Data only supplies the
        ' class and table name.
        Dim strSQL As String = ""
        Try
            If p_Data Is Nothing Then
                Throw New Exception("删除数据出错：实体没有实例化")
            End If
            Dim strTableName As String
            If p_TableName = "" Then
                strTableName = Me.GetTableName(p_Data, p_Where)
                If strTableName = "" Then
                    Throw New Exception("删除数据出错：在clsWhere实体和实体里都找不到查询的表名")
                End If
            Else
                strTableName = p_TableName
            End If
            ' p_Where is handed on as received, even when it is Nothing; how that case is treated
            ' is up to FunMakeDelete.
            strSQL = Me.DBMake.FunMakeDelete(Me.GetClassInfoDataByTableName(p_Data, strTableName), p_Where)
            Dim MyCommand As OleDbCommand = New OleDbCommand(strSQL, Me.Connection)
            BeginConnection()
            If Not (Me.v_Trans Is Nothing) Then
                MyCommand.Transaction = Me.v_Trans
            End If
            MyCommand.ExecuteNonQuery()
        Catch MyException As Exception
            Throw New Exception(strSQL & vbCrLf & MyException.Message)
        Finally
            CheckConnectionClose()
        End Try
        Return strSQL
    End Function
#End Region

#Region "基础数据增加函数"
    ''' <summary>
    ''' 依据Adapter进行更新(删除)
    ''' </summary>
    ''' <param name="p_Data">S_Data[In]：需要删除的实体</param>
    ''' <returns>执行的最后一条Sql语句,用于错行时生成Log文件</returns>
    ''' <history>
    '''		2003-7-16 19:31:46	Create
    '''</history>
    Public Function DeleteData(ByVal p_Data As clsData, _
                                      Optional ByVal p_UseTimeStamp As Boolean = False, _
                                      Optional ByVal p_TableName As String = "") As String Implements iDAL.DeleteData
        Dim strSQL As String = ""
        Try
            If p_Data Is Nothing Then
                Throw New Exception("删除数据出错：实体没有实例化")
            End If
            Dim strTableName As String
            If p_TableName = "" Then
                strTableName = Me.GetTableName(p_Data, Nothing)
                If strTableName = "" Then
                    Throw New Exception("删除数据出错：在实体里都找不到查询的表名")
                End If
            Else
                strTableName = p_TableName
            End If
            ' At least one row must be in the Deleted state, otherwise the method throws before
            ' any command is built.
            If GetRowCountByState(p_Data.Tables(strTableName), System.Data.DataViewRowState.Deleted) = 0 Then
                Throw New Exception("删除数据出错：找不到删除行")
            End If
            Dim MyCommand As OleDbCommand = DBMake.FunMakeDeleteCommand(Me.GetClassInfoDataByTableName(p_Data, strTableName), p_UseTimeStamp)
            With MyCommand
                strSQL = .CommandText
                .CommandTimeout = Factory.CommandTimeOut
                .Connection = Me.Connection
            End With
            With (Me.v_Adapter)
                .DeleteCommand = MyCommand
                BeginConnection()
                If Not Me.v_Trans Is Nothing Then
                    .DeleteCommand.Transaction = Me.v_Trans
                End If
                ' Only the Deleted rows are handed to Update, so Added and Modified rows in the
                ' same table stay pending. After a successful update the deleted rows are accepted
                ' and drop out of the table.
                .Update(p_Data.Tables(strTableName).Select("", "", DataViewRowState.Deleted))
            End With
        Catch MyException As Exception
            Throw New Exception(strSQL & vbCrLf & MyException.Message)
        Finally
            CheckConnectionClose()
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' 依据Adapter进行更新(增加)
    ''' </summary>
    ''' <param name="p_Data">XSData[In]：需要更新的实体</param>
    ''' <returns>执行的最后一条Sql语句,用于错行时生成Log文件</returns>
    ''' <history>
    '''		2003-7-16 19:46:43	Create
    '''</history>
    Public Function InsertData(ByVal p_Data As clsData, _
                                Optional ByVal p_TableName As String = "") As String Implements iDAL.InsertData
        Dim strSQL As String = ""
        Try
            If p_Data Is Nothing Then
                Throw New Exception("添加数据出错：实体没有实例化")
            End If
            Dim strTableName As String
            If p_TableName = "" Then
                strTableName = Me.GetTableName(p_Data, Nothing)
                If strTableName = "" Then
                    Throw New Exception("添加数据出错：在实体里都找不到查询的表名")
                End If
            Else
                strTableName = p_TableName
            End If
            ' Mirrors DeleteData for rows in the Added state: at least one is required, and only
            ' those rows are sent, through an insert command built by FunMakeInsertCommand.
            If GetRowCountByState(p_Data.Tables(strTableName), System.Data.DataViewRowState.Added) = 0 Then
                Throw New Exception("添加数据出错：找不到新增行")
            End If
            Dim MyCommand As OleDbCommand = Me.DBMake.FunMakeInsertCommand( _
                p_Data, Me.GetClassInfoDataByTableName(p_Data, strTableName))
            strSQL = MyCommand.CommandText
            MyCommand.CommandTimeout = Factory.CommandTimeOut
            MyCommand.Connection = Me.Connection
            With (Me.v_Adapter)
                .InsertCommand = MyCommand
                BeginConnection()
                If Not (Me.v_Trans Is Nothing) Then
                    .InsertCommand.Transaction = Me.v_Trans
                End If
                ' Update runs the insert once per selected row and accepts each one, so the rows
                ' become Unchanged and a second call finds no Added rows and throws.
                .Update(p_Data.Tables(strTableName).Select("", "", DataViewRowState.Added))
            End With
        Catch MyException As Exception
            Throw New Exception(strSQL & vbCrLf & MyException.Message)
        Finally
            Me.CheckConnectionClose()
        End Try
        Return strSQL
    End Function
#End Region

#Region "基础数据更新函数"
    ''' <summary>
    ''' 依据Adapter进行更新(更新)
    ''' </summary>
    ''' <param name="p_Data">XSData[In]：需要更新的实体</param>
    ''' <returns>执行的最后一条Sql语句,用于错行时生成Log文件</returns>
    ''' <history>
    '''		2003-7-16 19:52:27	Create
    '''</history>
    Public Function UpdateData(ByVal p_Data As clsData, _
                               Optional ByVal p_UseTimeStamp As Boolean = False, _
                               Optional ByVal p_TableName As String = "") As String Implements iDAL.UpdateData
        Dim strSQL As String = ""
        Try
            If p_Data Is Nothing Then
                Throw New Exception("更新数据出错：实体没有实例化")
            End If
            Dim strTableName As String
            If p_TableName = "" Then
                strTableName = Me.GetTableName(p_Data, Nothing)
                If strTableName = "" Then
                    Throw New Exception("更新数据出错：在实体里都找不到查询的表名")
                End If
            Else
                strTableName = p_TableName
            End If
            Dim MyClassInfo As ZALRAVEX.DD.clsDDClassInfoData
            MyClassInfo = Me.GetClassInfoDataByTableName(p_Data, strTableName)
            ' Sets up an adapter command for each row state present in the table, insert for
            ' Added, update for Modified, delete for Deleted, and then sends every pending change
            ' of that table in one Update call.
            Dim blnOK As Boolean = False
            If Me.GetRowCountByState(p_Data.Tables(strTableName), System.Data.DataViewRowState.Added) > 0 Then
                ''说明有新增行需要更新
                Dim MyCommand As OleDbCommand = Me.DBMake.FunMakeInsertCommand(p_Data, MyClassInfo)
                ' strSQL collects the text of each command built, each preceded by " | ". Example:
                ' with Added and Deleted rows it becomes " | " plus the insert text plus " | "
                ' plus the delete text; with Modified rows only it starts with " | " and the
                ' update text.
                strSQL = " | " & MyCommand.CommandText
                MyCommand.CommandTimeout = Factory.CommandTimeOut
                MyCommand.Connection = Me.Connection
                Me.v_Adapter.InsertCommand = MyCommand
                blnOK = True
            End If
            If Me.GetRowCountByState(p_Data.Tables(strTableName), System.Data.DataViewRowState.ModifiedCurrent) > 0 Then
                ''说明有更新行需要更新
                Me.SetUpdateDT(p_Data.Tables(strTableName))
                Dim MyCommand As OleDbCommand = Me.DBMake.FunMakeUpdateCommand(p_Data, MyClassInfo, p_UseTimeStamp)
                strSQL &= " | " & MyCommand.CommandText
                MyCommand.CommandTimeout = Factory.CommandTimeOut
                MyCommand.Connection = Me.Connection
                Me.v_Adapter.UpdateCommand = MyCommand
                blnOK = True
            End If
            If Me.GetRowCountByState(p_Data.Tables(strTableName), System.Data.DataViewRowState.Deleted) > 0 Then
                ''说明有删除行需要更新
                Dim MyCommand As OleDbCommand = Me.DBMake.FunMakeDeleteCommand(MyClassInfo, p_UseTimeStamp)
                strSQL &= " | " & MyCommand.CommandText
                MyCommand.CommandTimeout = Factory.CommandTimeOut
                MyCommand.Connection = Me.Connection
                Me.v_Adapter.DeleteCommand = MyCommand
                blnOK = True
            End If
            ' A table with no pending changes is treated as an error rather than a silent no-op.
            If Not blnOK Then
                Throw New Exception("更新数据出错：找不到添加、更新、删除行")
            End If
            ' One open connection serves all three commands; the transaction, when present, is
            ' attached only to the commands that exist.
            BeginConnection()
            With (Me.v_Adapter)
                If (Not (Me.v_Trans Is Nothing)) AndAlso Not (.InsertCommand Is Nothing) Then
                    .InsertCommand.Transaction = Me.v_Trans
                End If
                If (Not (Me.v_Trans Is Nothing)) AndAlso Not (.UpdateCommand Is Nothing) Then
                    .UpdateCommand.Transaction = Me.v_Trans
                End If
                If (Not (Me.v_Trans Is Nothing)) AndAlso Not (.DeleteCommand Is Nothing) Then
                    .DeleteCommand.Transaction = Me.v_Trans
                End If
                ' Update with a table name walks every changed row of that table and picks the
                ' insert, update or delete command by each row's state.
                .Update(p_Data, strTableName)
            End With
        Catch MyException As Exception
            Throw New Exception(strSQL & vbCrLf & MyException.Message)
        Finally
            Me.CheckConnectionClose()
        End Try
        Return strSQL
    End Function
#End Region

#Region "运行存储过程"
    ''' <summary>
    ''' 运行存储过程
    ''' </summary>
    ''' <param name="p_Proc">clsProcedure[In]：存储过程定义类</param>
    ''' <param name="p_DataSet">DataSet[In]:如果是运行有Select返回结果集的存储过程,则把结果集加载到该指定类.(如果指定了Mapping,则其值就不能为空)</param>
    ''' <returns>string[Out]:已经生成的存储过程语句(用于显示和调试)</returns>
    ''' <history>
    '''     2005/09/03 Add
    '''</history>
    Public Function ExecProcedure(ByVal p_Proc As clsProcedure, ByVal p_DataSet As DataSet) As String Implements iDAL.ExecProcedure
        Dim strSQL As String = ""
        Try
            If p_Proc Is Nothing Then
                Throw New Exception("运行存储过程出错：存储过程对象没有实例化")
            End If
            ' The command is created without a connection, which is attached only after the
            ' parameters are added and the Mapping check passes. Its timeout comes from p_Proc
            ' rather than Factory.
            Dim MyCommand As OleDbCommand = New OleDbCommand(p_Proc.ProcName)
            With MyCommand
                .CommandType = CommandType.StoredProcedure
                .CommandTimeout = p_Proc.CommandTimeOut
                Dim I As Integer
                For I = 0 To p_Proc.ProcParas.Length - 1
                    Dim MyPara As clsPara = p_Proc.ProcParas(I)
                    Dim MyOleDbPara As OleDbParameter
                    MyOleDbPara = Me.GetParameter(MyPara)
                    .Parameters.Add(MyOleDbPara)
                    ' Builds the log text one line per parameter, showing a Nothing value as
                    ' empty. Example: a procedure P with parameter A set to 5 gives "Procedure:P",
                    ' a line break, then the label followed by "A:5".
                    strSQL &= vbCrLf & "参数" & MyPara.Name & ":" & _
                        IIf(MyPara.Value Is Nothing, "", MyPara.Value).ToString()
                Next
                strSQL = "Procedure:" & p_Proc.ProcName & strSQL
                ' A Mapping means the procedure's result sets are to be loaded, which needs a
                ' DataSet to receive them; p_Proc.Mapping itself is read without a Nothing check.
                If p_Proc.Mapping.Count > 0 AndAlso p_DataSet Is Nothing Then
                    Throw New Exception("运行存储过程出错：指定了Mapping,则接收实体就必须实例化")
                End If
                .Connection = Me.Connection
                BeginConnection()
                If Not (Me.v_Trans Is Nothing) Then
                    .Transaction = Me.v_Trans
                End If
                If p_Proc.Mapping.Count > 0 Then
                    Dim MyAdapter As OleDbDataAdapter = New OleDbDataAdapter
                    With MyAdapter
                        ' Same naming as in ExecSQL: the first mapping is for result set Table,
                        ' the next for Table1, and so on. Without a Mapping the procedure runs
                        ' through ExecuteNonQuery and nothing is loaded.
                        For I = 0 To p_Proc.Mapping.Count - 1
                            If I = 0 Then
                                .TableMappings.Add("Table", p_Proc.Mapping.Item(I).ToString())
                            Else
                                .TableMappings.Add("Table" & I.ToString(), p_Proc.Mapping.Item(I).ToString())
                            End If
                        Next
                        .SelectCommand = MyCommand
                        .Fill(p_DataSet)
                    End With
                Else
                    .ExecuteNonQuery()
                End If
                ' After execution, Output and InputOutput values are copied back into the caller's
                ' clsPara objects as strings; a DBNull leaves the earlier value in place.
                ' Parameters are looked up by name, so a duplicate name would read the first
                ' match.
                For I = 0 To p_Proc.ProcParas.Length - 1
                    Dim MyPara As clsPara = p_Proc.ProcParas(I)
                    If MyPara.Direction = ParameterDirection.InputOutput Or _
                        MyPara.Direction = ParameterDirection.Output Then
                        If Not .Parameters(MyPara.Name).Value Is Convert.DBNull Then
                            MyPara.Value = CType(.Parameters(MyPara.Name).Value, String)
                        End If
                    End If
                Next
                .Dispose()
            End With
        Catch MyException As Exception
            Throw New Exception(strSQL & vbCrLf & MyException.Message)
        Finally
            CheckConnectionClose()
        End Try
        Return strSQL
    End Function
#End Region

#Region "生成查询SQL函数"
    ''' <summary>
    ''' 依据查询条件类生成相应的Where子句
    ''' </summary>
    ''' <param name="p_Where">S_Where[In]：查询条件类</param>
    ''' <param name="p_ClassName">String[In]：类名</param>
    ''' <param name="p_TableName">String[In]：表名</param>
    ''' <returns>生成的Where语句</returns>
    ''' <history>
    '''		2003-8-6 20:48:47	Create
    '''</history>
    Public Function GetWhereSQL(ByVal p_Where As clsWhere, ByVal p_ClassName As String, ByVal p_TableName As String) As String Implements iDAL.GetWhereSQL
        Dim strWhereSQL As String = ""
        Dim MyData As New clsData
        MyData.ClassName = p_ClassName
        Dim myDD As ZALRAVEX.DD.clsDDClassInfoData
        ''如果不是取得完整的内容的DD,则可以不必从后台去取DD
        If p_ClassName = "" Or p_TableName = "" Then
            myDD = New ZALRAVEX.DD.clsDDClassInfoData
        Else
            'NOTE:20060814 Modify:修改函数的参数个数
            myDD = Me.GetClassInfoDataByTableName(MyData, p_TableName, False, False)
        End If
        strWhereSQL = DBMake.FunMakeWhere(p_Where, myDD)
        Return strWhereSQL
    End Function

    ''' <summary>
    ''' 依据查询条件类检查相应的Where子句是否有效,如果有效就返回为空,否则返回错误信息!!
    ''' </summary>
    ''' <param name="p_Data">clsData[In]：实体类</param>
    ''' <param name="p_Where">S_Where[In]：查询条件类</param>
    ''' <returns>返回空表示检查成功,否则检查失败,返回错误信息!!</returns>
    ''' <history>
    '''		2003-8-6 20:53:36	Create
    ''' 2006-12-22 针对默认情况下，要新建一个Select TOP 1 语句，非Sql server用语
    ''' </history>
    Public Function CheckWhereSQL(ByVal p_Data As clsData, ByVal p_Where As clsWhere) As String Implements iDAL.CheckWhereSQL
        Dim strResult As String = ""
        Dim strSQL As String = ""
        Try
            ' Never throws: any failure, including a Nothing p_Where or p_Data, comes back as the
            ' SQL built so far plus the error message, and an empty result means the trial
            ' statement ran.
            If p_Where Is Nothing Then
                Throw New Exception("检查查询实体出错：clsWhere实体没有实例化")
            End If
            Dim strTableName As String
            strTableName = Me.GetTableName(p_Data, p_Where)
            If strTableName = "" Then
                Throw New Exception("检查查询实体出错：在clsWhere实体和接收实体里都找不到查询的表名")
            End If
            strSQL = Me.DBMake.FunMakeSelect(Me.GetClassInfoDataByTableName(p_Data, strTableName), _
                    p_Where, p_Data)
            If Not strSQL = "" AndAlso p_Where.TopNum = 0 Then
                ' This assumes the statement starts with the six letters of "select", or the 15
                ' of "select distinct". " TOP 1 " goes right after them, so the trial run returns
                ' at most one row; a TopNum of its own already limits it. Example: "select * from
                ' t" becomes "select TOP 1  * from t".
                strSQL = strSQL.Insert(If(strSQL.StartsWith("Select Distinct "), 15, 6), " TOP 1 ")
            End If
            ' The trial run goes through CheckSQL, which executes the statement on the instance
            ' connection.
            strResult = Me.CheckSQL(strSQL)
        Catch MyException As Exception
            strResult = strSQL & vbCrLf & MyException.Message
        End Try
        Return strResult
    End Function
    ''' <summary>
    ''' 检查SQL语句是否合法.
    ''' </summary>
    ''' <param name="p_SQL">string[In]：欲检查的SQL语句</param>
    ''' <returns>string[Out]：返回空表示成功,否则表示失败,并返回字符串信息</returns>
    ''' <history>
    ''' 	2006/08/06 Create
    ''' 2006-12-22 针对默认情况下，要新建一个Select TOP 1 语句，非Sql server用语
    ''' </history>
    Public Function CheckSQL(ByVal p_SQL As String) As String Implements iDAL.CheckSQL
        Dim Result As String = ""
        Try
            ' Option Compare Text makes this = ignore case, so "SELECT" and "Select" pass too.
            ' Text shorter than six characters makes Substring throw, which lands in the Catch and
            ' returns the generic error message.
            If p_SQL <> "" AndAlso p_SQL.Substring(0, 6) = "select" Then
                Dim MyPara As New clsParaPackage
                MyPara.CommandText = p_SQL
                ' ExecSQLNonQuery runs the select for real, inside the current transaction if one
                ' is open, and throws if the database rejects it; only success or failure is used
                ' here.
                Me.ExecSQLNonQuery(MyPara)
            ElseIf p_SQL = "" Then
                Result = "组合数据为空！"
            Else
                ' A statement that does not start with select is not run; the statement itself is
                ' returned as the failure text.
                Result = p_SQL
            End If
        Catch exp As Exception
            Result = "组合条件有错！"
        End Try
        Return Result
    End Function

#End Region

#Region "数据库操作"
    ''' <summary>
    ''' 开始事务
    ''' </summary>
    ''' <history>
    '''		2003-7-20 20:44:30	Create
    '''</history>
    Public Sub BeginTrans() Implements iDAL.BeginTrans
        ' A second call while a transaction is open does nothing, so transactions do not nest. The
        ' connection is opened first because BeginTransaction needs an open connection, and it
        ' stays open until CommitTrans or RollbackTrans.
        If Me.v_Trans Is Nothing Then
            BeginConnection()
            Me.v_Trans = CType(Me.Connection, OleDb.OleDbConnection).BeginTransaction()
        End If
    End Sub

    ''' <summary>
    ''' 提交事务
    ''' </summary>
    ''' <history>
    '''		2003-7-20 20:44:45	Create
    '''</history>
    Public Sub CommitTrans() Implements iDAL.CommitTrans
        If Not (Me.v_Trans Is Nothing) Then
            Try
                ' The Finally clears v_Trans even when Commit throws, so the instance is ready for
                ' a new BeginTrans; in that case the exception skips CloseConnection below.
                Me.v_Trans.Commit()
            Finally
                Me.v_Trans.Dispose()
                Me.v_Trans = Nothing
            End Try
        End If
        ' Runs also when no transaction was open, so CommitTrans always ends with the connection
        ' closed when it returns normally.
        Me.CloseConnection()
    End Sub

    ''' <summary>
    ''' 事务回滚
    ''' </summary>
    ''' <history>
    '''		2003-7-20 20:44:58	Create
    '''</history>
    Public Sub RollbackTrans() Implements iDAL.RollbackTrans
        If Not (Me.v_Trans Is Nothing) Then
            Try
                ' Same pattern as CommitTrans: the transaction is disposed and cleared whether or
                ' not Rollback succeeds.
                Me.v_Trans.Rollback()
            Finally
                Me.v_Trans.Dispose()
                Me.v_Trans = Nothing
            End Try
        End If
        Me.CloseConnection()
    End Sub
    ''' <summary>
    ''' 测试连接字符串是否有效
    ''' </summary>
    ''' <param name="p_ConnectionStr">String[In]：连接字符串</param>
    ''' <returns>String：返回错误信息,如果为空则表示连接字符串有效</returns>
    ''' <history>
    '''		2003-7-16 21:12:23	Create
    '''</history>
    Public Function TestConnection(ByVal p_ConnectionStr As String) As String Implements iDAL.TestConnection
        Dim strResult As String = ""
        Try
            ' Uses its own connection from p_ConnectionStr, so the instance connection and
            ' ConnectionStr are not touched. Returns the open error's message, or "" when opening
            ' succeeds.
            Dim MyConnection As New OleDb.OleDbConnection(p_ConnectionStr)
            MyConnection.Open()
            MyConnection.Close()
        Catch MyException As Exception
            Return MyException.Message
        End Try
        Return strResult
    End Function

    ''' <summary>
    ''' 打开连接
    ''' </summary>
    ''' <history>
    '''		2003-7-16 20:46:16	Create
    '''</history>
    Public Sub BeginConnection() Implements iDAL.BeginConnection
        ' Does nothing when the connection is already open, so methods can call it repeatedly and
        ' share one open connection.
        If Connection.State <> ConnectionState.Open Then
            Try
                Connection.Open()
            Catch MyException As Exception
                'NOTE:20060814 Add:判断ConnectionString是否为空
                If Connection.ConnectionString = "" Then
                    Throw New Exception("无法连接数据库：连接字符串为空！")
                Else
                    Throw New Exception("无法连接数据库：" & MyException.Message)
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' 关闭连接
    ''' </summary>
    ''' <history>
    '''		2003-7-16 20:46:31	Create
    '''</history>
    Public Sub CloseConnection() Implements iDAL.CloseConnection

        If Not (Me.Connection Is Nothing) Then
            If Me.Connection.State = ConnectionState.Open Then
                Me.Connection.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' 检查数据库连接是否可以关闭
    ''' </summary>
    ''' <history>
    '''     Create  2004/12/22
    ''' </history>
    Private Sub CheckConnectionClose()
        ' Closing the connection would end the pending transaction, so while v_Trans is set the
        ' connection stays open and only CommitTrans or RollbackTrans close it.
        If Me.v_Trans Is Nothing Then
            CloseConnection()
        End If
    End Sub
#End Region

#End Region

#Region "Private Function"

    ''' <summary>
    ''' p_Where is not consulted: the name is the TableName of the first table in p_Data, or "" when
    ''' p_Data is Nothing or has no tables. Example: a clsData holding tables Orders and Lines
    ''' yields "Orders".
    ''' </summary>
    Private Shared Function GetTableName(ByVal p_Data As clsData, ByVal p_Where As clsWhere) As String
        Dim strTableName As String = ""
        Try
            If strTableName = "" Then
                If Not (p_Data Is Nothing) Then
                    If p_Data.Tables.Count > 0 Then
                        strTableName = p_Data.Tables(0).TableName
                    End If
                End If
            End If
        Catch MyException As Exception
            Throw MyException
        End Try
        Return strTableName
    End Function

#Region "取得OleDbDataAdapter"
    ''' <summary>
    ''' 封装OleDbAdapter
    ''' </summary>
    ''' <param name="p_ClassName">string[In]：类名</param>
    ''' <param name="p_TableName">string[In]：表名</param>
    ''' <param name="p_OnlyDBField">bool[In]：是否仅返回数据表字段列表(不包含虚拟字段)</param>
    ''' <returns>OleDbDataAdapter[Out]：返回的OleDbDataAdapter</returns>
    ''' <history>
    '''     2005/02/18  Create
    '''     20060814    Modify:Add moretables:p_TableName
    '''</history>
    Private Shared Function GetAdapter(ByVal p_ClassName As String, ByVal p_TableName As String, _
        ByVal p_OnlyDBField As Boolean, _
        Optional ByVal p_IsSelect As Boolean = False) As OleDbDataAdapter
        Dim myAdapter As New OleDbDataAdapter
        myAdapter.SelectCommand = New OleDbCommand
        Dim strSelectSQL As String
        ' Both names empty loads the whole metadata table; otherwise rows are filtered by class
        ' and table name. Since a Nothing string equals "" here, Nothing counts as empty.
        If p_ClassName = "" And p_TableName = "" Then
            strSelectSQL = SQL_SELECT_DDCLASSINFO
        Else
            strSelectSQL = "Select * from zdDDClassInfo Where ClassName=? and TableName=? "
            ' The ? markers are bound by position, so ClassName must be added before TableName; If
            ' turns a Nothing name into "" so each parameter has a value.
            myAdapter.SelectCommand.Parameters.AddWithValue("@ClassName", If(p_ClassName, ""))
            myAdapter.SelectCommand.Parameters.AddWithValue("@TableName", If(p_TableName, ""))
            ' p_IsSelect adds rows whose FieldName contains a space to the IsDBField=1 rows.
            ' Example: with p_IsSelect False the text ends with "TableName=?  and IsDBField=1".
            If p_IsSelect Then
                strSelectSQL &= " and (IsDBField=" & 1 & " or InStr(FieldName,' ')>0)"
            Else
                strSelectSQL &= " and IsDBField=" & 1
            End If
        End If
        myAdapter.SelectCommand.CommandText = strSelectSQL
        myAdapter.SelectCommand.CommandType = CommandType.Text
        myAdapter.SelectCommand.CommandTimeout = Factory.CommandTimeOut
        ' The first result set goes to the zdDDClassInfo table of the receiving
        ' clsDDClassInfoData, which GetClassInfoDataByTableName then reads by that name.
        myAdapter.TableMappings.Add("Table", "zdDDClassInfo")
        Return myAdapter
    End Function

    ''' <summary>
    ''' 依据表名取得相应的DDClassInfo实体(只加载当前类和表名的DDClassInfo,不加载连接字段内容且必须指定类名和表名)
    ''' </summary>
    ''' <param name="p_Data">clsData[In]：实体数据类</param>
    ''' <param name="p_TableName">string[In]：表名</param>
    ''' <param name="p_OnlyDBField">bool[In]：是否仅返回数据表字段列表(不包含虚拟字段)</param>
    ''' <returns>MyClassInfo[Out]：返回的实体</returns>
    ''' <remarks>
    ''' 属性集合
    ''' </remarks>
    ''' <history>
    '''     2005/02/18  Create
    '''     20060814    Modify:Add more tables:p_TableName
    ''' </history>
    Private Function GetClassInfoDataByTableName(ByVal p_Data As clsData, ByVal p_TableName As String, _
        Optional ByVal p_OnlyDBField As Boolean = True, _
        Optional ByVal p_IsSelect As Boolean = False) As DD.clsDDClassInfoData
        Dim MyAdapter As OleDbDataAdapter
        Dim MyConnection As OleDb.OleDbConnection
        Try
            ' Names recognised by clsSysTable are answered from it, with no database read.
            If clsSysTable.IsSysTable(p_TableName) Then
                Return clsSysTable.GetClassInfoDataByTableName(p_Data, p_TableName)
            End If
            Dim MyClassInfo As New ZALRAVEX.DD.clsDDClassInfoData
            ' A separate short-lived connection is used, so the metadata read does not go through
            ' the instance connection and does not join v_Trans.
            MyConnection = New OleDbConnection(ConnectionStr)
            MyAdapter = Me.GetAdapter(p_Data.ClassName, p_TableName, _
                p_OnlyDBField, p_IsSelect)
            MyAdapter.SelectCommand.Connection = MyConnection
            MyConnection.Open()
            MyAdapter.Fill(MyClassInfo)
            MyAdapter.SelectCommand.Dispose()
            If Not (MyConnection Is Nothing) Then
                MyConnection.Close()
            End If
            ' Finding no metadata rows for the class and table is an error, and the message names
            ' both.
            If MyClassInfo.Tables("zdDDClassInfo").Rows.Count = 0 Then
                Throw New Exception("[类" & p_Data.ClassName & "的表" & p_TableName & "]在zdDDClassInfo里找不到信息")
            End If
            MyClassInfo.QueryTableName = p_TableName
            Return MyClassInfo
        Catch MyException As Exception
            Throw MyException
        Finally
            If Not (MyConnection Is Nothing) Then
                If MyConnection.State = ConnectionState.Open Then
                    MyConnection.Close()
                End If
            End If
            If Not (MyAdapter Is Nothing) Then
                MyAdapter.Dispose()
            End If
        End Try
    End Function
#End Region
    ''' <summary>
    ''' 设置更新表达式
    ''' </summary>
    ''' <param name="p_Table">DataTable[In]：需要更新的表</param>
    ''' <history>
    '''		2003-7-2 21:07:46	Create
    '''</history>
    Private Sub SetUpdateDT(ByVal p_Table As DataTable)
        Dim I As Integer
        Dim blnFind As Boolean = False
        ' The update-time column is looked up by name, and with Option Compare Text the comparison
        ' ignores case. Tables without that column are left unchanged and GetDBTime is not called.
        For I = 0 To p_Table.Columns.Count - 1
            If p_Table.Columns(I).ColumnName = clsDBMake.UpdateDTFieldName Then
                blnFind = True
                Exit For
            End If
        Next
        If blnFind Then
            Dim dtmNow As DateTime
            ' One database time is read and applied to every modified row, so all rows in one
            ' update share the same stamp; if GetDBTime fails, DateTime.MinValue is what gets
            ' written.
            dtmNow = Me.GetDBTime()
            Dim MyView As New DataView(p_Table)
            MyView.RowStateFilter = DataViewRowState.ModifiedCurrent
            ' The view shows only rows in the ModifiedCurrent state, so Added and Deleted rows are
            ' not stamped.
            For I = 0 To MyView.Count - 1
                MyView.Item(I).Item(clsDBMake.UpdateDTFieldName) = dtmNow
            Next
        End If
    End Sub

    ''' <summary>
    ''' 取得OleDbParameter
    ''' </summary>
    ''' <param name="p_ProPara">clsProcedurePara[In]：过程参数对象</param>
    ''' <returns>OleDbParameter[Out]:根据传入的过程参数对象生成并且返回的OleDbParameter</returns>
    ''' <history>
    ''' 2005/03/22 Add      支持clsProcedurePara 里的Size属性
    '''</history>
    Private Function GetParameter(ByVal p_ProPara As clsPara) As OleDb.OleDbParameter
        Dim MyPara As New OleDb.OleDbParameter(p_ProPara.Name, Me.GetDBType(p_ProPara.DBType))
        ' A Nothing value becomes DBNull so the provider sends a database null.
        If Not p_ProPara.Value Is Nothing Then
            MyPara.Value = p_ProPara.Value
        Else
            MyPara.Value = DBNull.Value
        End If
        MyPara.Size = p_ProPara.Size
        MyPara.Direction = p_ProPara.Direction
        ' A negative Size means none was given: Output and InputOutput parameters get a size of
        ' 8000 so returned text has room, others get 0 and the provider sizes them from the value.
        ' Example: Size -1 with Direction Output gives Size 8000.
        If MyPara.Size < 0 Then
            If MyPara.Direction = ParameterDirection.InputOutput Or _
                MyPara.Direction = ParameterDirection.Output Then
                MyPara.Size = 8000
            Else
                MyPara.Size = 0
            End If
        End If
        Return MyPara
    End Function

    ''' <summary>
    ''' 获得数据库类型
    ''' </summary>
    ''' <param name="p_Type">Int32[In]:类型</param>
    ''' <returns>OleDbType[Out]：返回的类型</returns>
    ''' <history>
    '''		2003-7-16 15:32:08	Create
    '''</history>
    Private Function GetDBType(ByVal p_Type As MyDBType) As OleDb.OleDbType
        ' Any MyDBType not listed here falls through to VarChar.
        Select Case p_Type
            Case MyDBType.DateTime
                Return OleDb.OleDbType.Date
            Case MyDBType.Image
                Return OleDb.OleDbType.LongVarBinary
            Case MyDBType.Int
                Return OleDb.OleDbType.Integer
            Case MyDBType.Number
                Return OleDb.OleDbType.Decimal
            Case MyDBType.NVarChar
                Return OleDb.OleDbType.VarWChar
            Case MyDBType.Text
                Return OleDb.OleDbType.LongVarWChar
            Case Else
                Return OleDb.OleDbType.VarChar
        End Select
    End Function

    ''' <summary>
    ''' 依据状态得到总行数
    ''' </summary>
    ''' <param name="p_Table">DataTable[In]：要得到建行数的表</param>
    ''' <param name="p_State">DataViewRowState[In]：要指定的状态</param>
    ''' <returns>int32[Out]：行数</returns>
    ''' <history>
    '''		2003-7-16 15:31:36	Create
    '''</history>
    Private Function GetRowCountByState(ByVal p_Table As DataTable, ByVal p_State As DataViewRowState) As Int32
        ' The row state filter makes the view's Count the number of rows in that state; the table
        ' itself is not changed.
        Dim MyView As New DataView(p_Table)
        MyView.RowStateFilter = p_State
        Return MyView.Count
    End Function

    ''' <summary>
    ''' 把SQL语句中的多表连接调整成Access要求的带括号的写法
    ''' </summary>
    ''' <param name="p_SQL">SQL[In]：SQL语句</param>
    ''' <returns>String[Out]：转换后的SQL语句</returns>
    ''' <remarks>Inner Join & Left Outer Join 的SQL语句调整用</remarks>
    ''' <history>
    '''		2003-7-18 20:30:34	Create
    ''' </history>

    Private Function FormatSQL(ByVal p_SQL As String) As String
        Dim MyString As New StringBuilder
        ' The whole statement is lowercased, including text inside quoted literals, and the
        ' lowercased text is returned even when it has no join.
        MyString.Append(p_SQL.ToLower)
        Try
            Dim intIndex As Integer
            Dim I As Integer
            Dim intCount As Integer
            Dim intLOJCount As Integer = 0
            Dim intIJCount As Integer = 0
            ' Counts occurrences by searching again from one past each hit; a first IndexOf of -1
            ' leaves the count at 0.
            Dim intIJ As Integer = MyString.ToString().IndexOf("Inner Join".ToLower())
            intIndex = intIJ
            ''算出有几个内连接和左关联
            While intIndex >= 0
                intIndex = MyString.ToString().IndexOf("Inner Join".ToLower(), intIndex + 1)
                intIJCount += 1
            End While
            Dim intLOJ As Integer = MyString.ToString().IndexOf("Left Outer Join".ToLower())
            intIndex = intLOJ
            While intIndex >= 0
                intIndex = MyString.ToString().IndexOf("Left Outer Join".ToLower(), intIndex + 1)
                intLOJCount += 1
            End While
            Dim IsLOJFirst As Boolean
            ''是先内连接还是先左关联
            If intIJ > 0 And intIJ < intLOJ Then
                IsLOJFirst = False
            Else
                IsLOJFirst = True
            End If
            ' Doubling the left-join count means parentheses are added only when at least one left
            ' outer join is present; statements with inner joins alone come back just lowercased.
            If intLOJCount + intLOJCount > 1 Then
                intCount = 0
                ' Each join except the very first gets ")" inserted before the space in front of
                ' its keyword, closing the join before it. Adding 5 moves the search start past
                ' the keyword just handled so the next search finds the following one.
                For I = 0 To intLOJCount - 1
                    intCount = MyString.ToString().IndexOf("Left Outer Join".ToLower(), intCount)
                    If IsLOJFirst And I = 0 Then
                        '不需要加()
                    Else
                        MyString.Insert(intCount - 1, ")")
                    End If
                    intCount = intCount + 5
                Next
                intCount = 0
                For I = 0 To intIJCount - 1
                    intCount = MyString.ToString().IndexOf("Inner Join".ToLower(), intCount)
                    If Not IsLOJFirst And I = 0 Then
                        '不需要加()
                    Else
                        MyString.Insert(intCount - 1, ")")
                    End If
                    intCount = intCount + 5

                Next


                ' The opening parentheses go in front of the table that precedes the first join,
                ' found by scanning left from the space before that join's keyword.
                If IsLOJFirst Then
                    I = intLOJ - 1
                Else
                    I = intIJ - 1
                End If
                Dim blnHaveBlanket As Boolean = False '判断是不是已经有括号包含所有的内容，
                While I > 0
                    If MyString.ToString().Substring(I, 1) = " " Then
                        blnHaveBlanket = True
                    End If
                    I = I - 1
                    If blnHaveBlanket Then
                        If MyString.ToString().Substring(I, 1) = " " Then
                            Exit While
                        End If
                    End If
                End While
                If I > 0 Then
                    Dim strString As String = ""
                    ' One "(" per join, less one, balances the ")" added above. Example: "select *
                    ' from a left outer join b on a.x=b.x left outer join c on a.y=c.y" becomes
                    ' "select * from( a left outer join b on a.x=b.x) left outer join c on
                    ' a.y=c.y".
                    For intCount = 0 To intLOJCount + intIJCount - 2
                        strString = strString & "("
                    Next
                    MyString.Insert(I, strString)
                End If

            End If
        Catch MyException As Exception
            ' Any error while rewriting the joins falls back to the plain lowercased statement
            ' instead of a half-edited one.
            MyString = New StringBuilder
            MyString.Append(p_SQL.ToLower)
        End Try
        Return MyString.ToString

    End Function
#End Region

End Class
