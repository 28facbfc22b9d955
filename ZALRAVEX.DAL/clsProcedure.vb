''' <summary>
''' Describes a stored-procedure call: its name, an array of clsPara parameters, a per-call timeout
''' and a Mapping list of strings. The list exists from construction and can only be filled in
''' place. ProcParas starts as Nothing, and CommandTimeOut starts at 0 rather than Factory's default
''' of 80.
''' </summary>
Public Class clsProcedure
#Region "Field"
    Private _Mapping As List(Of String) = New List(Of String)

    Private _ProcParas() As clsPara

    Private _ProcName As String

    Private _CommandTimeOut As Integer

#End Region

#Region "Property"
    Public ReadOnly Property Mapping() As List(Of String)
        Get
            Return _Mapping
        End Get
    End Property

    Public Property ProcParas() As clsPara()
        Get
            Return _ProcParas
        End Get
        Set(ByVal Value As clsPara())
            _ProcParas = Value
        End Set
    End Property

    Public Property ProcName() As String
        Get
            Return _ProcName
        End Get
        Set(ByVal Value As String)
            _ProcName = Value
        End Set
    End Property

    Public Property CommandTimeOut() As Integer
        Get
            Return _CommandTimeOut
        End Get
        Set(ByVal Value As Integer)
            _CommandTimeOut = Value
        End Set
    End Property
#End Region
End Class
