' Stand-in for the database server. No SQL Server, Oracle or Access engine can be had here, so the
' client classes of stubs/Database run the DAL's commands on the SQLite file named by the
' connection string's Data Source, through Mono.Data.Sqlite. This file is the part the three
' clients share: connection, command, parameter, transaction, the text rules and the functions.

Namespace Global.DatabaseStandIn

    ''' <summary>
    ''' A connection to the SQLite file of the connection string's Data Source; other keys are
    ''' ignored. Each client names the functions it offers and how its parameters stand in the text.
    ''' </summary>
    Public MustInherit Class StandInConnection
        Inherits DbConnection

        Private Shared ReadOnly s_Registered As New List(Of Type)
        Private v_ConnectionString As String = ""
        Private v_Inner As SqliteConnection
        Friend PendingTransaction As StandInTransaction

        Protected Sub New(ByVal p_ConnectionString As String)
            ConnectionString = p_ConnectionString
        End Sub

        ''' <summary>The SQL functions this server offers, as SqliteFunction classes.</summary>
        Protected MustOverride Function FunctionTypes() As Type()

        ''' <summary>
        ''' How the parameter p_Name stands in the text; Nothing when parameters bind by position.
        ''' </summary>
        Friend MustOverride Function PlaceholderOf(ByVal p_Name As String) As String

        ''' <summary>True where this server compares text without case.</summary>
        Friend MustOverride ReadOnly Property ComparesWithoutCase() As Boolean

        ''' <summary>
        ''' True where a column declared timestamp or rowversion is this server's row version.
        ''' </summary>
        Friend Overridable ReadOnly Property HasRowVersion() As Boolean
            Get
                Return False
            End Get
        End Property

        Friend ReadOnly Property Inner() As SqliteConnection
            Get
                Return v_Inner
            End Get
        End Property

        Public Overrides Property ConnectionString() As String
            Get
                Return v_ConnectionString
            End Get
            Set(ByVal value As String)
                v_ConnectionString = If(value, "")
            End Set
        End Property

        Public Overrides ReadOnly Property Database() As String
            Get
                ' This gives the Data Source, the SQLite file, unlike SqlConnection.Database,
                ' which gives the database named by Initial Catalog.
                Return DataSource
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource() As String
            Get
                Dim l_Builder As New DbConnectionStringBuilder
                l_Builder.ConnectionString = v_ConnectionString
                ' Only the key Data Source is read here, so a string that names its server with
                ' SqlConnection's synonym Server gives an empty source.
                If l_Builder.ContainsKey("Data Source") Then Return CStr(l_Builder("Data Source"))
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion() As String
            Get
                ' The SQLite library's version is given whether the connection is open or closed,
                ' unlike SqlConnection.ServerVersion, which gives the server's and throws on a
                ' closed connection.
                Return SqliteConnection.SQLiteVersion
            End Get
        End Property

        Public Overrides ReadOnly Property State() As ConnectionState
            Get
                If v_Inner Is Nothing Then Return ConnectionState.Closed
                Return ConnectionState.Open
            End Get
        End Property

        Public Overrides Sub Open()
            If v_Inner IsNot Nothing Then Throw New InvalidOperationException("The connection is already open.")
            Dim l_File As String = DataSource
            If l_File = "" Then Throw New InvalidOperationException("The ConnectionString property has not been initialized.")
            SyncLock s_Registered
                For Each l_Type As Type In FunctionTypes()
                    If Not s_Registered.Contains(l_Type) Then
                        SqliteFunction.RegisterFunction(l_Type)
                        s_Registered.Add(l_Type)
                    End If
                Next
            End SyncLock
            Dim l_Inner As New SqliteConnection("Data Source=" & l_File & ";Version=3")
            l_Inner.Open()
            v_Inner = l_Inner
        End Sub

        Public Overrides Sub Close()
            If PendingTransaction IsNot Nothing Then PendingTransaction.Rollback()
            If v_Inner IsNot Nothing Then
                v_Inner.Dispose()
                v_Inner = Nothing
            End If
        End Sub

        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
            ' Switching databases is not offered here, unlike SqlConnection.ChangeDatabase, which
            ' changes the current database of an open connection.
            Throw New NotSupportedException()
        End Sub

        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
            ' The isolation level asked for is ignored and the transaction always reports
            ' Serializable, unlike SqlTransaction, which keeps the level given, ReadCommitted by
            ' default.
            If v_Inner Is Nothing Then Throw New InvalidOperationException("BeginTransaction requires an open connection.")
            PendingTransaction = NewTransaction()
            PendingTransaction.Begin(Me, v_Inner.BeginTransaction())
            Return PendingTransaction
        End Function

        Protected MustOverride Function NewTransaction() As StandInTransaction

        Protected Overrides Function CreateDbCommand() As DbCommand
            ' CreateCommand throws here, unlike SqlConnection and OracleConnection, which return a
            ' new command on the connection; the client's command has to be built with its
            ' constructor.
            Throw New NotSupportedException()
        End Function

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then Close()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public MustInherit Class StandInTransaction
        Inherits DbTransaction

        Private v_Connection As StandInConnection
        Private v_Inner As SqliteTransaction

        Friend Sub Begin(ByVal p_Connection As StandInConnection, ByVal p_Inner As SqliteTransaction)
            v_Connection = p_Connection
            v_Inner = p_Inner
        End Sub

        Friend ReadOnly Property Inner() As SqliteTransaction
            Get
                Return v_Inner
            End Get
        End Property

        Protected Overrides ReadOnly Property DbConnection() As DbConnection
            Get
                Return v_Connection
            End Get
        End Property

        Public Overrides ReadOnly Property IsolationLevel() As IsolationLevel
            Get
                Return IsolationLevel.Serializable
            End Get
        End Property

        Public Overrides Sub Commit()
            Finish(True)
        End Sub

        Public Overrides Sub Rollback()
            Finish(False)
        End Sub

        Private Sub Finish(ByVal p_Commit As Boolean)
            If v_Inner Is Nothing Then Throw New InvalidOperationException("This transaction has completed; it is no longer usable.")
            If p_Commit Then v_Inner.Commit() Else v_Inner.Rollback()
            v_Inner.Dispose()
            v_Inner = Nothing
            v_Connection.PendingTransaction = Nothing
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing AndAlso v_Inner IsNot Nothing Then Rollback()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public MustInherit Class StandInParameter
        Inherits DbParameter

        Private v_Name As String = ""
        Private v_SourceColumn As String = ""

        Public Overrides Property DbType() As DbType = DbType.String
        Public Overrides Property Direction() As ParameterDirection = ParameterDirection.Input
        Public Overrides Property IsNullable() As Boolean
        Public Overrides Property Size() As Integer
        Public Overrides Property SourceColumnNullMapping() As Boolean
        Public Overrides Property SourceVersion() As DataRowVersion = DataRowVersion.Current
        Public Overrides Property Value() As Object

        Public Overrides Property ParameterName() As String
            Get
                Return v_Name
            End Get
            Set(ByVal value As String)
                v_Name = If(value, "")
            End Set
        End Property

        Public Overrides Property SourceColumn() As String
            Get
                Return v_SourceColumn
            End Get
            Set(ByVal value As String)
                v_SourceColumn = If(value, "")
            End Set
        End Property

        Public Overrides Sub ResetDbType()
            DbType = DbType.String
        End Sub

        ''' <summary>
        ''' Fills the members that every client's full constructor takes.
        ''' </summary>
        Protected Sub Init(ByVal p_Name As String, ByVal p_Size As Integer, ByVal p_Direction As ParameterDirection, ByVal p_IsNullable As Boolean, _
                           ByVal p_SourceColumn As String, ByVal p_Version As DataRowVersion, ByVal p_Value As Object)
            ParameterName = p_Name
            Size = p_Size
            Direction = p_Direction
            IsNullable = p_IsNullable
            SourceColumn = p_SourceColumn
            SourceVersion = p_Version
            Value = p_Value
        End Sub

        ''' <summary>True for parameters that only mark a result set and carry no value.</summary>
        Friend Overridable ReadOnly Property MarksResultSet() As Boolean
            Get
                Return False
            End Get
        End Property
    End Class

    Public Class StandInParameterCollection(Of T As {StandInParameter, New})
        Inherits DbParameterCollection

        Private ReadOnly v_Items As New List(Of T)

        Public Function AddWithValue(ByVal p_Name As String, ByVal p_Value As Object) As T
            Dim l_Parameter As New T
            l_Parameter.ParameterName = p_Name
            l_Parameter.Value = p_Value
            v_Items.Add(l_Parameter)
            Return l_Parameter
        End Function

        Public Overrides ReadOnly Property Count() As Integer
            Get
                Return v_Items.Count
            End Get
        End Property

        Public Overrides ReadOnly Property SyncRoot() As Object
            Get
                Return v_Items
            End Get
        End Property

        Public Overrides Function Add(ByVal value As Object) As Integer
            ' A null or repeated parameter is accepted here, unlike SqlParameterCollection.Add,
            ' which throws ArgumentNullException for null and ArgumentException for a parameter
            ' already in a collection.
            v_Items.Add(CType(value, T))
            Return v_Items.Count - 1
        End Function

        Public Overrides Sub AddRange(ByVal values As Array)
            For Each l_Item As Object In values
                Add(l_Item)
            Next
        End Sub

        Public Overrides Sub Clear()
            v_Items.Clear()
        End Sub

        Public Overrides Function Contains(ByVal value As Object) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Function Contains(ByVal value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Sub CopyTo(ByVal array As Array, ByVal index As Integer)
            CType(v_Items, ICollection).CopyTo(array, index)
        End Sub

        Public Overrides Function GetEnumerator() As IEnumerator
            Return v_Items.GetEnumerator()
        End Function

        Public Overrides Function IndexOf(ByVal value As Object) As Integer
            Return v_Items.IndexOf(TryCast(value, T))
        End Function

        Public Overrides Function IndexOf(ByVal parameterName As String) As Integer
            Return v_Items.FindIndex(Function(p) String.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Overrides Sub Insert(ByVal index As Integer, ByVal value As Object)
            v_Items.Insert(index, CType(value, T))
        End Sub

        Public Overrides Sub Remove(ByVal value As Object)
            ' Removing a parameter that is not in the list does nothing here, unlike
            ' SqlParameterCollection.Remove, which throws ArgumentException.
            v_Items.Remove(CType(value, T))
        End Sub

        Public Overrides Sub RemoveAt(ByVal index As Integer)
            v_Items.RemoveAt(index)
        End Sub

        Public Overrides Sub RemoveAt(ByVal parameterName As String)
            RemoveAt(IndexOf(parameterName))
        End Sub

        Protected Overrides Function GetParameter(ByVal index As Integer) As DbParameter
            Return v_Items(index)
        End Function

        Protected Overrides Function GetParameter(ByVal parameterName As String) As DbParameter
            Dim l_Index As Integer = IndexOf(parameterName)
            If l_Index < 0 Then Throw New IndexOutOfRangeException("No parameter named " & parameterName & ".")
            Return v_Items(l_Index)
        End Function

        Protected Overrides Sub SetParameter(ByVal index As Integer, ByVal value As DbParameter)
            v_Items(index) = CType(value, T)
        End Sub

        Protected Overrides Sub SetParameter(ByVal parameterName As String, ByVal value As DbParameter)
            SetParameter(IndexOf(parameterName), value)
        End Sub
    End Class

    ''' <summary>
    ''' Runs its text, or the body of the stored procedure it names, statement by statement on
    ''' SQLite, after the rewrites in StandInText.
    ''' </summary>
    Public MustInherit Class StandInCommand
        Inherits DbCommand

        Private v_Text As String = ""
        Private v_Connection As StandInConnection
        Private v_Transaction As StandInTransaction

        ''' <summary>
        ''' CommandTimeout starts at 0 and is never applied, unlike SqlCommand, whose default is 30
        ''' seconds.
        ''' </summary>
        Public Overrides Property CommandTimeout() As Integer
        Public Overrides Property CommandType() As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible() As Boolean
        ' The adapter then sends inserts, updates and deletes through ExecuteNonQuery.
        Public Overrides Property UpdatedRowSource() As UpdateRowSource = UpdateRowSource.None

        Public Overrides Property CommandText() As String
            Get
                Return v_Text
            End Get
            Set(ByVal value As String)
                v_Text = If(value, "")
            End Set
        End Property

        Protected Overrides Property DbConnection() As DbConnection
            Get
                Return v_Connection
            End Get
            Set(ByVal value As DbConnection)
                v_Connection = CType(value, StandInConnection)
            End Set
        End Property

        Protected Overrides Property DbTransaction() As DbTransaction
            Get
                Return v_Transaction
            End Get
            Set(ByVal value As DbTransaction)
                v_Transaction = CType(value, StandInTransaction)
            End Set
        End Property

        ''' <summary>
        ''' Cancel and Prepare do nothing here, while SqlCommand.Prepare creates a prepared version
        ''' of the command on the server.
        ''' </summary>
        Public Overrides Sub Cancel()
        End Sub

        Public Overrides Sub Prepare()
        End Sub

        Protected Overrides Function CreateDbParameter() As DbParameter
            ' CreateParameter throws here, unlike SqlCommand and OracleCommand, which return a new
            ' parameter of the client's type.
            Throw New NotSupportedException()
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            ' Statements that return rows add nothing to the count, so a lone select gives 0 here,
            ' where SqlCommand.ExecuteNonQuery gives -1.
            Return Run(New List(Of DataTable))
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Dim l_Tables As New List(Of DataTable)
            Run(l_Tables)
            If l_Tables.Count = 0 OrElse l_Tables(0).Rows.Count = 0 Then Return Nothing
            Return l_Tables(0).Rows(0)(0)
        End Function

        Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
            ' Every result set is read in full before the reader is returned and behavior is
            ' ignored, so CommandBehavior.CloseConnection does not close the connection with the
            ' reader, unlike SqlCommand.ExecuteReader.
            Dim l_Tables As New List(Of DataTable)
            Run(l_Tables)
            ' A table with no columns stands for "no result set": the adapter skips it.
            If l_Tables.Count = 0 Then l_Tables.Add(New DataTable)
            Return New DataTableReader(l_Tables.ToArray())
        End Function

        ''' <summary>
        ''' Runs every statement; each result set goes into p_Tables. Returns the rows changed.
        ''' </summary>
        Private Function Run(ByVal p_Tables As List(Of DataTable)) As Integer
            If v_Connection Is Nothing OrElse v_Connection.State <> ConnectionState.Open Then
                Throw New InvalidOperationException("The command requires an open connection.")
            End If
            If v_Connection.PendingTransaction IsNot Nothing AndAlso v_Transaction IsNot v_Connection.PendingTransaction Then
                Throw New InvalidOperationException("The command must have the pending transaction of its connection.")
            End If
            Dim l_IsProcedure As Boolean = (CommandType = CommandType.StoredProcedure)
            Dim l_Text As String = If(l_IsProcedure, ProcedureBody(), v_Text)
            Dim l_Changed As Integer = 0
            Dim l_Position As Integer = 0
            Dim l_Parameters As New List(Of StandInParameter)
            For Each l_Parameter As StandInParameter In Parameters
                If Not l_Parameter.MarksResultSet Then l_Parameters.Add(l_Parameter)
            Next
            For Each l_Statement As String In StandInText.Split(l_Text)
                For Each l_Sql As String In StandInText.Rewrite(l_Statement, v_Connection)
                    Using l_Command As SqliteCommand = Bind(l_Sql, l_Parameters, l_Position)
                        Using l_Reader As SqliteDataReader = l_Command.ExecuteReader()
                            If l_Reader.FieldCount = 0 Then
                                l_Changed += Math.Max(l_Reader.RecordsAffected, 0)
                            Else
                                Dim l_Table As DataTable = ReadTable(l_Reader)
                                If Not (l_IsProcedure AndAlso SetsOutput(l_Table)) Then p_Tables.Add(l_Table)
                            End If
                        End Using
                    End Using
                Next
            Next
            Return l_Changed
        End Function

        Private Function ProcedureBody() As String
            Using l_Command As SqliteCommand = NewInnerCommand("select Body from StandInProcedure where ProcName = @ProcName collate nocase")
                l_Command.Parameters.Add(New SqliteParameter("@ProcName", v_Text))
                Dim l_Body As Object = l_Command.ExecuteScalar()
                If l_Body Is Nothing OrElse IsDBNull(l_Body) Then
                    Throw New InvalidOperationException("Could not find stored procedure '" & v_Text & "'.")
                End If
                Return CStr(l_Body)
            End Using
        End Function

        ''' <summary>
        ''' SQLite's command for p_Sql on this command's connection and transaction.
        ''' </summary>
        Private Function NewInnerCommand(ByVal p_Sql As String) As SqliteCommand
            Dim l_Command As New SqliteCommand(p_Sql, v_Connection.Inner)
            If v_Transaction IsNot Nothing Then l_Command.Transaction = v_Transaction.Inner
            Return l_Command
        End Function

        ''' <summary>
        ''' Binds p_Parameters to the placeholders of p_Sql: by name, or in order where the server
        ''' binds by position, p_Position counting on across the statements of the text.
        ''' </summary>
        Private Function Bind(ByVal p_Sql As String, ByVal p_Parameters As List(Of StandInParameter), ByRef p_Position As Integer) As SqliteCommand
            Dim l_Positional As String = Nothing
            Dim l_Places As List(Of String) = StandInText.Placeholders(p_Sql, l_Positional)
            Dim l_Command As SqliteCommand = NewInnerCommand(p_Sql)
            If v_Connection.PlaceholderOf("") Is Nothing Then
                l_Command.CommandText = l_Positional
                For Each l_Place As String In l_Places
                    If p_Position >= p_Parameters.Count Then Throw New InvalidOperationException("No value given for one or more required parameters.")
                    l_Command.Parameters.Add(New SqliteParameter(CStr(Nothing), ValueOf(p_Parameters(p_Position))))
                    p_Position += 1
                Next
            Else
                For Each l_Place As String In l_Places
                    Dim l_Found As StandInParameter = p_Parameters.Find(Function(p) String.Equals(v_Connection.PlaceholderOf(p.ParameterName), l_Place, StringComparison.OrdinalIgnoreCase))
                    If l_Found Is Nothing Then Throw New InvalidOperationException("Must declare the variable '" & l_Place & "'.")
                    If Not l_Command.Parameters.Contains(l_Place) Then l_Command.Parameters.Add(New SqliteParameter(l_Place, ValueOf(l_Found)))
                Next
            End If
            Return l_Command
        End Function

        Private Shared Function ValueOf(ByVal p_Parameter As StandInParameter) As Object
            ' An input parameter whose Value is Nothing is sent as NULL here, unlike SqlCommand,
            ' which throws that the parameter was not supplied.
            If p_Parameter.Direction = ParameterDirection.Output OrElse p_Parameter.Value Is Nothing Then Return DBNull.Value
            Return p_Parameter.Value
        End Function

        ''' <summary>
        ''' A result whose every column is named after an Output or InputOutput parameter sets those
        ''' parameters from its first row instead of being a result set.
        ''' </summary>
        Private Function SetsOutput(ByVal p_Table As DataTable) As Boolean
            ' Output parameters are set only by such a select, and a ReturnValue parameter is
            ' never set, unlike SqlCommand, which fills both from the procedure's own output.
            Dim l_Targets As New List(Of StandInParameter)
            For Each l_Column As DataColumn In p_Table.Columns
                Dim l_Name As String = l_Column.ColumnName
                Dim l_Index As Integer = Parameters.IndexOf(l_Name)
                If l_Index < 0 Then Return False
                Dim l_Parameter As StandInParameter = CType(Parameters(l_Index), StandInParameter)
                If l_Parameter.Direction <> ParameterDirection.Output AndAlso l_Parameter.Direction <> ParameterDirection.InputOutput Then Return False
                l_Targets.Add(l_Parameter)
            Next
            If p_Table.Rows.Count > 0 Then
                For i As Integer = 0 To l_Targets.Count - 1
                    l_Targets(i).Value = p_Table.Rows(0)(i)
                Next
            End If
            Return True
        End Function

        ''' <summary>
        ''' Reads one result set; repeated column names get 1, 2, ... as the adapter would give them,
        ''' and each column the type of its values.
        ''' </summary>
        Private Function ReadTable(ByVal p_Reader As SqliteDataReader) As DataTable
            Dim l_Rows As New List(Of Object())
            While p_Reader.Read()
                Dim l_Values(p_Reader.FieldCount - 1) As Object
                p_Reader.GetValues(l_Values)
                l_Rows.Add(l_Values)
            End While
            Dim l_Table As New DataTable
            For i As Integer = 0 To p_Reader.FieldCount - 1
                Dim l_Name As String = p_Reader.GetName(i)
                Dim l_Unique As String = l_Name
                Dim l_No As Integer = 0
                While l_Table.Columns.Contains(l_Unique)
                    l_No += 1
                    l_Unique = l_Name & l_No.ToString()
                End While
                Dim l_Type As Type = Nothing
                For Each l_Values As Object() In l_Rows
                    If Not IsDBNull(l_Values(i)) Then
                        If l_Type Is Nothing Then
                            l_Type = l_Values(i).GetType()
                        ElseIf l_Type IsNot l_Values(i).GetType() Then
                            l_Type = GetType(Object)
                        End If
                    End If
                Next
                If l_Type Is Nothing Then l_Type = p_Reader.GetFieldType(i)
                l_Table.Columns.Add(l_Unique, l_Type)
            Next
            For Each l_Values As Object() In l_Rows
                l_Table.Rows.Add(l_Values)
            Next
            Return l_Table
        End Function
    End Class

    ''' <summary>A client's command, with its parameters typed as the client's own.</summary>
    Public MustInherit Class StandInCommand(Of TParameter As {StandInParameter, New})
        Inherits StandInCommand

        Private ReadOnly v_Parameters As New StandInParameterCollection(Of TParameter)

        Public Shadows ReadOnly Property Parameters() As StandInParameterCollection(Of TParameter)
            Get
                Return v_Parameters
            End Get
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection() As DbParameterCollection
            Get
                Return v_Parameters
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A client's adapter: DbDataAdapter's own Fill and Update, with the commands typed as the
    ''' client's own.
    ''' </summary>
    Public MustInherit Class StandInDataAdapter(Of TCommand As DbCommand)
        Inherits DbDataAdapter

        Public Shadows Property SelectCommand() As TCommand
            Get
                Return CType(MyBase.SelectCommand, TCommand)
            End Get
            Set(ByVal value As TCommand)
                MyBase.SelectCommand = value
            End Set
        End Property

        Public Shadows Property InsertCommand() As TCommand
            Get
                Return CType(MyBase.InsertCommand, TCommand)
            End Get
            Set(ByVal value As TCommand)
                MyBase.InsertCommand = value
            End Set
        End Property

        Public Shadows Property UpdateCommand() As TCommand
            Get
                Return CType(MyBase.UpdateCommand, TCommand)
            End Get
            Set(ByVal value As TCommand)
                MyBase.UpdateCommand = value
            End Set
        End Property

        Public Shadows Property DeleteCommand() As TCommand
            Get
                Return CType(MyBase.DeleteCommand, TCommand)
            End Get
            Set(ByVal value As TCommand)
                MyBase.DeleteCommand = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The text rules: statement splitting, placeholders, and the rewrites of what the servers
    ''' accept and SQLite does not, for the forms the DAL writes.
    ''' </summary>
    Friend NotInheritable Class StandInText

        Private Const OPTS As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

        ''' <summary>
        ''' Walks p_Sql outside quotes and brackets; p_Visit gets each position there.
        ''' </summary>
        Private Shared Sub Walk(ByVal p_Sql As String, ByVal p_Visit As Func(Of Integer, Integer))
            Dim i As Integer = 0
            While i < p_Sql.Length
                Dim l_Close As Char = ChrW(0)
                Select Case p_Sql(i)
                    Case "'"c : l_Close = "'"c
                    Case """"c : l_Close = """"c
                    Case "["c : l_Close = "]"c
                End Select
                If l_Close <> ChrW(0) Then
                    Dim l_End As Integer = p_Sql.IndexOf(l_Close, i + 1)
                    i = If(l_End < 0, p_Sql.Length, l_End + 1)
                Else
                    i = p_Visit(i)
                End If
            End While
        End Sub

        ''' <summary>Splits a script on the semicolons that stand outside quotes.</summary>
        Public Shared Function Split(ByVal p_Sql As String) As List(Of String)
            Dim l_List As New List(Of String)
            Dim l_Start As Integer = 0
            Walk(p_Sql, Function(i)
                            If p_Sql(i) = ";"c Then
                                l_List.Add(p_Sql.Substring(l_Start, i - l_Start))
                                l_Start = i + 1
                            End If
                            Return i + 1
                        End Function)
            l_List.Add(p_Sql.Substring(l_Start))
            l_List.RemoveAll(Function(s) s.Trim() = "")
            Return l_List
        End Function

        ''' <summary>
        ''' The placeholders of p_Sql in order: "?", or a name after @ or :. p_Positional gets the
        ''' text with every placeholder as a plain "?".
        ''' </summary>
        Public Shared Function Placeholders(ByVal p_Sql As String, ByRef p_Positional As String) As List(Of String)
            Dim l_List As New List(Of String)
            Dim l_Out As New Text.StringBuilder
            Dim l_Last As Integer = 0
            Walk(p_Sql, Function(i)
                            Dim l_Match As Match = Regex.Match(p_Sql.Substring(i), "^(\?|[@:]\w+)")
                            If Not l_Match.Success OrElse (i > 0 AndAlso (Char.IsLetterOrDigit(p_Sql(i - 1)) OrElse p_Sql(i - 1) = ":"c)) Then Return i + 1
                            l_List.Add(l_Match.Value)
                            l_Out.Append(p_Sql, l_Last, i - l_Last).Append("?")
                            l_Last = i + l_Match.Length
                            Return l_Last
                        End Function)
            p_Positional = l_Out.Append(p_Sql.Substring(l_Last)).ToString()
            Return l_List
        End Function

        ''' <summary>
        ''' The trigger [table_column_p_Name] that, after p_Event on p_Table and where p_When holds,
        ''' sets p_Column of the row to p_Value.
        ''' </summary>
        Private Shared Function SetAfter(ByVal p_Event As String, ByVal p_Table As String, ByVal p_Column As String, ByVal p_Name As String, _
                                         ByVal p_When As String, ByVal p_Value As String) As String
            Return "Create Trigger [" & p_Table.Trim("["c, "]"c) & "_" & p_Column.Trim("["c, "]"c) & "_" & p_Name & "] After " & p_Event & " On " & p_Table & _
                p_When & " Begin Update " & p_Table & " Set " & p_Column & " = " & p_Value & " Where rowid = New.rowid; End"
        End Function

        ''' <summary>
        ''' The statement as SQLite runs it, followed by any statement it needs after it.
        ''' </summary>
        Public Shared Function Rewrite(ByVal p_Sql As String, ByVal p_Connection As StandInConnection) As List(Of String)
            Dim l_After As New List(Of String)
            Dim l_Sql As String = p_Sql.Trim()
            Dim l_Match As Match

            ' Select [Distinct] Top N ...  ->  Select [Distinct] ... LIMIT N
            l_Match = Regex.Match(l_Sql, "^(select\s+(?:distinct\s+)?)top\s+(\d+)\s(.*)$", OPTS)
            If l_Match.Success Then l_Sql = l_Match.Groups(1).Value & l_Match.Groups(3).Value & " LIMIT " & l_Match.Groups(2).Value

            ' Oracle's select * from (...) where rownum <= N  ->  select * from (...) LIMIT N
            l_Sql = Regex.Replace(l_Sql, "^(select\s+\*\s+from\s+\(.*\))\s+where\s+rownum\s*<=\s*(\d+)$", "$1 LIMIT $2", OPTS)

            ' Delete T From T <joins> where ...  ->  the rows of T that the joined select finds
            l_Match = Regex.Match(l_Sql, "^delete\s+(\w+)\s+from\s+(\1\b.*)$", OPTS)
            If l_Match.Success Then
                l_Sql = "Delete From " & l_Match.Groups(1).Value & " Where rowid In (Select " & l_Match.Groups(1).Value & ".rowid From " & l_Match.Groups(2).Value & ")"
            Else
                ' Delete T Where ...  ->  Delete From T Where ...
                l_Match = Regex.Match(l_Sql, "^delete\s+(?!from\b)(\w+\b.*)$", OPTS)
                If l_Match.Success Then l_Sql = "Delete From " & l_Match.Groups(1).Value
            End If

            ' Oracle's SysDate  ->  StandInSysDate(), and its one-row table dual goes
            l_Sql = Regex.Replace(l_Sql, "\bSysDate\b(?!\s*\()", "StandInSysDate()", OPTS)
            l_Sql = Regex.Replace(l_Sql, "\s+from\s+dual\b", "", OPTS)

            ' convert(varchar,cast(X as datetime),111) compares as the date part of X
            l_Sql = Regex.Replace(l_Sql, "convert\(\s*varchar\s*,\s*cast\((.+?)\s+as\s+datetime\)\s*,\s*111\s*\)", "date($1)", OPTS)

            ' A column declared IDENTITY(1,1) numbers itself
            l_Match = Regex.Match(l_Sql, "^create\s+table\s+([\w\[\]\.]+)", OPTS)
            If l_Match.Success Then
                Dim l_Table As String = l_Match.Groups(1).Value
                l_Sql = Regex.Replace(l_Sql, "([\w\[\]]+)(\s+\w+(?:\s*\([\d\s,]*\))?)\s+identity\s*\(\s*1\s*,\s*1\s*\)(\s+not\s+null)?", _
                    Function(m)
                        Dim l_Column As String = m.Groups(1).Value
                        l_After.Add(SetAfter("Insert", l_Table, l_Column, "identity", " When New." & l_Column & " Is Null", _
                            "(Select IfNull(Max(" & l_Column & "), 0) + 1 From " & l_Table & ")"))
                        Return l_Column & m.Groups(2).Value
                    End Function, OPTS)

                ' A column declared timestamp or rowversion gets a new row version, as binary, on every
                ' insert and update where the server has row versions
                If p_Connection.HasRowVersion Then
                    l_Sql = Regex.Replace(l_Sql, "(?<=[(,]\s*)([\w\[\]]+)\s+(?:timestamp|rowversion)\b", _
                        Function(m)
                            Dim l_Column As String = m.Groups(1).Value
                            For Each l_Event As String In {"Insert", "Update"}
                                l_After.Add(SetAfter(l_Event, l_Table, l_Column, l_Event & "_rowversion", "", "StandInRowVersion()"))
                            Next
                            Return l_Column & " binary"
                        End Function, OPTS)
                End If

                ' Text columns compare without case where the server does
                If p_Connection.ComparesWithoutCase Then
                    l_Sql = Regex.Replace(l_Sql, "(?<=[(,]\s*[\w\[\]]+\s+)\w*(?:char|text|clob|memo)\w*(?:\s*\(\s*(?:\d+|max)\s*\))?", "$0 Collate NoCase", OPTS)
                End If
            End If

            l_After.Insert(0, l_Sql)
            Return l_After
        End Function
    End Class

    ''' <summary>
    ''' Dates as the functions take and give them: SQLite holds them as text.
    ''' </summary>
    Friend NotInheritable Class StandInDates

        Public Shared Function ToDate(ByVal p_Value As Object) As Date
            If TypeOf p_Value Is Date Then Return CDate(p_Value)
            Return Date.Parse(CStr(p_Value), Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Shared Function ToText(ByVal p_Date As Date) As String
            Return p_Date.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>An Oracle date format (any case) as a .NET one: 'yyyy-MM-dd hh24:mi:ss'.</summary>
        Public Shared Function OracleFormat(ByVal p_Format As String) As String
            Return Translate(p_Format, "hh24", "HH", "yyyy", "yyyy", "mm", "MM", "dd", "dd", "hh", "hh", "mi", "mm", "ss", "ss")
        End Function

        ''' <summary>An Access date format (any case) as a .NET one: 'yyyy-mm-dd hh:nn:ss'.</summary>
        Public Shared Function AccessFormat(ByVal p_Format As String) As String
            Return Translate(p_Format, "yyyy", "yyyy", "mm", "MM", "dd", "dd", "hh", "HH", "nn", "mm", "ss", "ss")
        End Function

        Private Shared Function Translate(ByVal p_Format As String, ByVal ParamArray p_Pairs() As String) As String
            Dim l_Map As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim l_Pattern As New List(Of String)
            For i As Integer = 0 To p_Pairs.Length - 1 Step 2
                l_Map(p_Pairs(i)) = p_Pairs(i + 1)
                l_Pattern.Add(p_Pairs(i))
            Next
            Return Regex.Replace(p_Format, String.Join("|", l_Pattern), Function(m) l_Map(m.Value), RegexOptions.IgnoreCase)
        End Function
    End Class

#Region "Functions"
    ''' <summary>Getdate(): the current time.</summary>
    <SqliteFunction(Name:="Getdate", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Public Class GetdateFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            ' The time comes back as text to the second, unlike SQL Server's GETDATE, which gives
            ' a datetime with fractions of a second.
            Return StandInDates.ToText(Now)
        End Function
    End Class

    ''' <summary>charindex(a, b): the 1-based place of a in b, 0 when absent, ignoring case.</summary>
    <SqliteFunction(Name:="charindex", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class CharindexFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If IsDBNull(args(0)) OrElse IsDBNull(args(1)) Then Return DBNull.Value
            ' The search always ignores case and takes no start position, unlike SQL Server's
            ' CHARINDEX, which follows the collation and takes an optional third argument.
            Return CStr(args(1)).IndexOf(CStr(args(0)), StringComparison.OrdinalIgnoreCase) + 1
        End Function
    End Class
#End Region

End Namespace
