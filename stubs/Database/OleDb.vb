' Stand-in for the database server: the OLE DB client classes the DAL uses for Access, running its
' commands on SQLite through the shared part in StandInDatabase.vb. As with OLE DB, parameters bind
' by position to the ? (or @name) placeholders of the text. OleDbType stays System.Data's.

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Inherits DatabaseStandIn.StandInConnection

        Public Sub New(ByVal p_ConnectionString As String)
            MyBase.New(p_ConnectionString)
        End Sub

        Protected Overrides Function FunctionTypes() As Type()
            Return {GetType(DatabaseStandIn.NowFunction), GetType(DatabaseStandIn.FormatFunction), GetType(DatabaseStandIn.CDateFunction), _
                    GetType(DatabaseStandIn.CStrFunction), GetType(DatabaseStandIn.CIntFunction), GetType(DatabaseStandIn.CLngFunction), _
                    GetType(DatabaseStandIn.CBoolFunction), GetType(DatabaseStandIn.CDblFunction)}
        End Function

        ' Parameters bind by position.
        Friend Overrides Function PlaceholderOf(ByVal p_Name As String) As String
            Return Nothing
        End Function

        ' Access compares text without case.
        Friend Overrides ReadOnly Property ComparesWithoutCase() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Function NewTransaction() As DatabaseStandIn.StandInTransaction
            Return New OleDbTransaction
        End Function
    End Class

    Public Class OleDbTransaction
        Inherits DatabaseStandIn.StandInTransaction
    End Class

    Public Class OleDbParameter
        Inherits DatabaseStandIn.StandInParameter

        Public Sub New()
        End Sub

        Public Sub New(ByVal p_Name As String, ByVal p_Type As OleDbType)
            ParameterName = p_Name
            OleDbType = p_Type
        End Sub

        Public Sub New(ByVal p_Name As String, ByVal p_Type As OleDbType, ByVal p_Size As Integer, ByVal p_SourceColumn As String)
            Me.New(p_Name, p_Type)
            Size = p_Size
            SourceColumn = p_SourceColumn
        End Sub

        Public Sub New(ByVal p_Name As String, ByVal p_Type As OleDbType, ByVal p_Size As Integer, ByVal p_Direction As ParameterDirection, ByVal p_IsNullable As Boolean, _
                       ByVal p_Precision As Byte, ByVal p_Scale As Byte, ByVal p_SourceColumn As String, ByVal p_Version As DataRowVersion, ByVal p_Value As Object)
            ' p_Precision and p_Scale are ignored in this stub, unlike System.Data.OleDb, which
            ' sets Precision and Scale from them.
            OleDbType = p_Type
            Init(p_Name, p_Size, p_Direction, p_IsNullable, p_SourceColumn, p_Version, p_Value)
        End Sub

        Public Property OleDbType() As OleDbType = OleDbType.VarWChar
    End Class

    Public Class OleDbCommand
        Inherits DatabaseStandIn.StandInCommand(Of OleDbParameter)

        Public Sub New()
        End Sub

        Public Sub New(ByVal p_Text As String)
            CommandText = p_Text
        End Sub

        Public Sub New(ByVal p_Text As String, ByVal p_Connection As OleDbConnection)
            CommandText = p_Text
            Connection = p_Connection
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Inherits DatabaseStandIn.StandInDataAdapter(Of OleDbCommand)

        Public Sub New()
        End Sub

        Public Sub New(ByVal p_Text As String, ByVal p_Connection As OleDbConnection)
            SelectCommand = New OleDbCommand(p_Text, p_Connection)
        End Sub
    End Class

End Namespace

Namespace Global.DatabaseStandIn

    ''' <summary>Now(): the current time.</summary>
    <SqliteFunction(Name:="Now", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Public Class NowFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            ' Returns the time as text in this stub, where Access's Now returns a Date value.
            Return StandInDates.ToText(Date.Now)
        End Function
    End Class

    ''' <summary>format(value, format): a date as text in an Access format such as 'yyyy-mm-dd'.</summary>
    <SqliteFunction(Name:="format", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class FormatFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If IsDBNull(args(0)) Then Return DBNull.Value
            ' Any non-null first argument is read as a date here, unlike Access's Format, which
            ' also formats numbers and text.
            Return StandInDates.ToDate(args(0)).ToString(StandInDates.AccessFormat(CStr(args(1))), Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>The Access conversions CDate, CStr, CInt, CLng, CBool and CDbl.</summary>
    Public MustInherit Class ConversionFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If IsDBNull(args(0)) Then Return DBNull.Value
            Return Convert(args(0))
        End Function
        Protected MustOverride Function Convert(ByVal p_Value As Object) As Object
    End Class

    <SqliteFunction(Name:="CDate", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class CDateFunction
        Inherits ConversionFunction
        Protected Overrides Function Convert(ByVal p_Value As Object) As Object
            Return StandInDates.ToText(StandInDates.ToDate(p_Value))
        End Function
    End Class

    <SqliteFunction(Name:="CStr", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class CStrFunction
        Inherits ConversionFunction
        Protected Overrides Function Convert(ByVal p_Value As Object) As Object
            Return CStr(p_Value)
        End Function
    End Class

    <SqliteFunction(Name:="CInt", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class CIntFunction
        Inherits ConversionFunction
        Protected Overrides Function Convert(ByVal p_Value As Object) As Object
            Return CInt(p_Value)
        End Function
    End Class

    <SqliteFunction(Name:="CLng", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class CLngFunction
        Inherits ConversionFunction
        Protected Overrides Function Convert(ByVal p_Value As Object) As Object
            Return CLng(p_Value)
        End Function
    End Class

    <SqliteFunction(Name:="CBool", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class CBoolFunction
        Inherits ConversionFunction
        Protected Overrides Function Convert(ByVal p_Value As Object) As Object
            ' True becomes 1 in this stub, whereas Access stores True as -1.
            Return If(CBool(p_Value), 1, 0)
        End Function
    End Class

    <SqliteFunction(Name:="CDbl", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class CDblFunction
        Inherits ConversionFunction
        Protected Overrides Function Convert(ByVal p_Value As Object) As Object
            Return CDbl(p_Value)
        End Function
    End Class

End Namespace
