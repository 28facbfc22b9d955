' Stand-in for the database server: the SQL Server client classes the DAL uses, running its
' commands on SQLite through the shared part in StandInDatabase.vb. SqlDbType stays System.Data's.

Namespace Global.System.Data.SqlClient

    Public Class SqlConnection
        Inherits DatabaseStandIn.StandInConnection

        Public Sub New(ByVal p_ConnectionString As String)
            MyBase.New(p_ConnectionString)
        End Sub

        Protected Overrides Function FunctionTypes() As Type()
            Return {GetType(DatabaseStandIn.GetdateFunction), GetType(DatabaseStandIn.CharindexFunction), GetType(DatabaseStandIn.RowVersionFunction)}
        End Function

        ' Parameters are named with their @ in the text.
        Friend Overrides Function PlaceholderOf(ByVal p_Name As String) As String
            Return p_Name
        End Function

        ' timestamp and rowversion are SQL Server's row version.
        Friend Overrides ReadOnly Property HasRowVersion() As Boolean
            Get
                Return True
            End Get
        End Property

        ' SQL Server compares text without case.
        Friend Overrides ReadOnly Property ComparesWithoutCase() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Function NewTransaction() As DatabaseStandIn.StandInTransaction
            Return New SqlTransaction
        End Function
    End Class

    Public Class SqlTransaction
        Inherits DatabaseStandIn.StandInTransaction
    End Class

    Public Class SqlParameter
        Inherits DatabaseStandIn.StandInParameter

        Public Sub New()
        End Sub

        Public Sub New(ByVal p_Name As String, ByVal p_Type As SqlDbType)
            ParameterName = p_Name
            SqlDbType = p_Type
        End Sub

        Public Sub New(ByVal p_Name As String, ByVal p_Type As SqlDbType, ByVal p_Size As Integer, ByVal p_SourceColumn As String)
            Me.New(p_Name, p_Type)
            Size = p_Size
            SourceColumn = p_SourceColumn
        End Sub

        Public Sub New(ByVal p_Name As String, ByVal p_Type As SqlDbType, ByVal p_Size As Integer, ByVal p_Direction As ParameterDirection, ByVal p_IsNullable As Boolean, _
                       ByVal p_Precision As Byte, ByVal p_Scale As Byte, ByVal p_SourceColumn As String, ByVal p_Version As DataRowVersion, ByVal p_Value As Object)
            SqlDbType = p_Type
            Init(p_Name, p_Size, p_Direction, p_IsNullable, p_SourceColumn, p_Version, p_Value)
        End Sub

        Public Property SqlDbType() As SqlDbType = SqlDbType.NVarChar
    End Class

    Public Class SqlCommand
        Inherits DatabaseStandIn.StandInCommand(Of SqlParameter)

        Public Sub New()
        End Sub

        Public Sub New(ByVal p_Text As String)
            CommandText = p_Text
        End Sub

        Public Sub New(ByVal p_Text As String, ByVal p_Connection As SqlConnection)
            CommandText = p_Text
            Connection = p_Connection
        End Sub
    End Class

    Public Class SqlDataAdapter
        Inherits DatabaseStandIn.StandInDataAdapter(Of SqlCommand)

        Public Sub New()
        End Sub

        Public Sub New(ByVal p_Text As String, ByVal p_Connection As SqlConnection)
            SelectCommand = New SqlCommand(p_Text, p_Connection)
        End Sub
    End Class

End Namespace

Namespace Global.DatabaseStandIn

    ''' <summary>
    ''' StandInRowVersion(): a new 8-byte row version, greater than any given before in this process
    ''' and, as it starts from the clock, than those of earlier processes.
    ''' </summary>
    <SqliteFunction(Name:="StandInRowVersion", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Public Class RowVersionFunction
        Inherits SqliteFunction
        Private Shared s_Last As Long
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Dim l_Bytes As Byte()
            SyncLock GetType(RowVersionFunction)
                s_Last = Math.Max(s_Last + 1, Date.UtcNow.Ticks)
                l_Bytes = BitConverter.GetBytes(s_Last)
            End SyncLock
            Array.Reverse(l_Bytes)
            Return l_Bytes
        End Function
    End Class

End Namespace
