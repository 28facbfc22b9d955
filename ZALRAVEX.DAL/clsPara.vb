' Describes one command parameter for the data layer as plain settable state with no checks: a
' name, a MyDBType, a value, a size and a ParameterDirection. clsParaPackage and clsProcedure
' carry arrays of these objects.
Imports System.Data

Public Class clsPara


#Region "Field"
    Private _Name As String


    ''' <summary>
    ''' New parameters default to Varchar unless DBType is set.
    ''' </summary>
    Private _DBType As MyDBType = MyDBType.Varchar


    ''' <summary>
    ''' Typed as Object, so any value or Nothing can be stored; no conversion to DBType happens
    ''' here.
    ''' </summary>
    Private _Value As Object

    ''' <summary>
    ''' Stays 0 until Size is assigned.
    ''' </summary>
    Private _Size As Integer = 0


    ''' <summary>
    ''' Uses System.Data's ParameterDirection and defaults to Input.
    ''' </summary>
    Private _Direction As ParameterDirection = ParameterDirection.Input
#End Region

#Region "Property"
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Public Property DBType() As MyDBType
        Get
            Return _DBType
        End Get
        Set(ByVal Value As MyDBType)
            _DBType = Value
        End Set
    End Property

    Public Property Value() As Object
        Get
            Return _Value
        End Get
        Set(ByVal Value As Object)
            _Value = Value
        End Set
    End Property

    Public Property Size() As Integer
        Get
            Return _Size
        End Get
        Set(ByVal Value As Integer)
            _Size = Value
        End Set
    End Property

    Public Property Direction() As ParameterDirection
        Get
            Return _Direction
        End Get
        Set(ByVal Value As ParameterDirection)
            _Direction = Value
        End Set
    End Property


#End Region

End Class
