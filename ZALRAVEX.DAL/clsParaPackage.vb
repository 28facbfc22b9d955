''' <summary>
''' Bundles a command text with an array of clsPara parameters and a list of strings named Mapping.
''' Mapping is created once per instance and exposed read-only, so callers fill it in place.
''' ParaList is Nothing until it is assigned.
''' </summary>
Public Class clsParaPackage
#Region "Field"
    Private v_CommandText As String
    Private v_Mapping As List(Of String) = New List(Of String)
    Private v_ParaList() As clsPara
#End Region

#Region "Constructor"
    Public Sub New()

    End Sub

    Public Sub New(ByVal p_CommandText As String)
        v_CommandText = p_CommandText
    End Sub
#End Region

#Region "Property"
    Public Property CommandText() As String
        Get
            Return v_CommandText
        End Get
        Set(ByVal Value As String)
            v_CommandText = Value
        End Set
    End Property

    Public ReadOnly Property Mapping() As List(Of String)
        Get
            Return v_Mapping
        End Get
    End Property

    Public Property ParaList() As clsPara()
        Get
            Return v_ParaList
        End Get
        Set(ByVal Value As clsPara())
            v_ParaList = Value
        End Set
    End Property
#End Region
End Class
