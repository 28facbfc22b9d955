' Stand-in for the database server: the Oracle client classes the DAL uses, running its commands
' on SQLite through the shared part in StandInDatabase.vb. OracleType stays the enum of .NET
' Framework's System.Data.OracleClient.

Namespace Global.System.Data.OracleClient

    Public Class OracleConnection
        Inherits DatabaseStandIn.StandInConnection

        Public Sub New(ByVal p_ConnectionString As String)
            MyBase.New(p_ConnectionString)
        End Sub

        Protected Overrides Function FunctionTypes() As Type()
            Return {GetType(DatabaseStandIn.SysDateFunction), GetType(DatabaseStandIn.ToCharFunction), GetType(DatabaseStandIn.ToDateFunction)}
        End Function

        ' A parameter named without a prefix binds to :name in the text.
        Friend Overrides Function PlaceholderOf(ByVal p_Name As String) As String
            Return ":" & p_Name.TrimStart(":"c)
        End Function

        ' Oracle compares text with case.
        Friend Overrides ReadOnly Property ComparesWithoutCase() As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Overrides Function NewTransaction() As DatabaseStandIn.StandInTransaction
            Return New OracleTransaction
        End Function
    End Class

    Public Class OracleTransaction
        Inherits DatabaseStandIn.StandInTransaction
    End Class

    Public Class OracleParameter
        Inherits DatabaseStandIn.StandInParameter

        Public Sub New()
        End Sub

        Public Sub New(ByVal p_Name As String, ByVal p_Type As OracleType)
            ParameterName = p_Name
            OracleType = p_Type
        End Sub

        Public Sub New(ByVal p_Name As String, ByVal p_Type As OracleType, ByVal p_Size As Integer, ByVal p_SourceColumn As String)
            Me.New(p_Name, p_Type)
            Size = p_Size
            SourceColumn = p_SourceColumn
        End Sub

        Public Sub New(ByVal p_Name As String, ByVal p_Type As OracleType, ByVal p_Size As Integer, ByVal p_Direction As ParameterDirection, ByVal p_IsNullable As Boolean, _
                       ByVal p_Precision As Byte, ByVal p_Scale As Byte, ByVal p_SourceColumn As String, ByVal p_Version As DataRowVersion, ByVal p_Value As Object)
            OracleType = p_Type
            ' Precision and scale are dropped here, while .NET Framework's OracleParameter keeps
            ' them in its Precision and Scale properties.
            Init(p_Name, p_Size, p_Direction, p_IsNullable, p_SourceColumn, p_Version, p_Value)
        End Sub

        ''' <summary>
        ''' Setting OracleType leaves DbType at its default of String here, while .NET Framework's
        ''' OracleParameter sets DbType to match the OracleType it is given.
        ''' </summary>
        Public Property OracleType() As OracleType = OracleType.VarChar

        ' Cursor output parameters (Cur_Return, Cur_Return1, ...) only mark the result sets, which
        ' come from the body's selects in order.
        Friend Overrides ReadOnly Property MarksResultSet() As Boolean
            Get
                Return OracleType = OracleType.Cursor
            End Get
        End Property
    End Class

    Public Class OracleCommand
        Inherits DatabaseStandIn.StandInCommand(Of OracleParameter)

        Public Sub New()
        End Sub

        Public Sub New(ByVal p_Text As String)
            CommandText = p_Text
        End Sub

        Public Sub New(ByVal p_Text As String, ByVal p_Connection As OracleConnection)
            CommandText = p_Text
            Connection = p_Connection
        End Sub
    End Class

    Public Class OracleDataAdapter
        Inherits DatabaseStandIn.StandInDataAdapter(Of OracleCommand)

        Public Sub New()
        End Sub

        Public Sub New(ByVal p_Text As String, ByVal p_Connection As OracleConnection)
            SelectCommand = New OracleCommand(p_Text, p_Connection)
        End Sub
    End Class

End Namespace

Namespace Global.DatabaseStandIn

    ''' <summary>StandInSysDate(): the current time, what Oracle's SysDate gives.</summary>
    <SqliteFunction(Name:="StandInSysDate", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Public Class SysDateFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return StandInDates.ToText(Now)
        End Function
    End Class

    ''' <summary>to_Char(date, format): the date as text in an Oracle format.</summary>
    <SqliteFunction(Name:="to_Char", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class ToCharFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If IsDBNull(args(0)) Then Return DBNull.Value
            ' Only the elements OracleFormat maps are translated; any other Oracle format element
            ' is read as .NET format text, unlike Oracle's to_Char.
            Return StandInDates.ToDate(args(0)).ToString(StandInDates.OracleFormat(CStr(args(1))), Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>To_Date(text, format): the text read in an Oracle format.</summary>
    <SqliteFunction(Name:="To_Date", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class ToDateFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If IsDBNull(args(0)) Then Return DBNull.Value
            Return StandInDates.ToText(Date.ParseExact(CStr(args(0)), StandInDates.OracleFormat(CStr(args(1))), Globalization.CultureInfo.InvariantCulture))
        End Function
    End Class

End Namespace
