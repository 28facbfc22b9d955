' A DataSet that also carries a class name, a success flag, a return message, a return value and a
' remark alongside its tables, so one serializable object can hold both data and the outcome of an
' operation. The second constructor is the serialization constructor and hands the stream to
' DataSet.
Imports System.Runtime.Serialization

<Serializable(), System.Diagnostics.DebuggerNonUserCode()> _
<System.ComponentModel.DesignerCategory("ZALRAVEX")> _
<CLSCompliant(True)> _
Public Class clsData
    Inherits DataSet

    Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub
    ''' <summary>
    ''' Each string property turns a null backing field into an empty string when read, so the
    ''' getter never returns Nothing, even after the property is set to Nothing.
    ''' </summary>
    Private _ClassName As String
    Public Property ClassName() As String
        Get
            If _ClassName Is Nothing Then _ClassName = ""
            Return _ClassName
        End Get
        Set(ByVal Value As String)
            _ClassName = Value
        End Set
    End Property
    Private _ReturnMessage As String
    Public Property ReturnMessage() As String
        Get
            If _ReturnMessage Is Nothing Then _ReturnMessage = ""
            Return _ReturnMessage
        End Get
        Set(ByVal Value As String)
            _ReturnMessage = Value
        End Set
    End Property
    ''' <summary>
    ''' Result is False until it is set.
    ''' </summary>
    Private _Result As Boolean
    Public Property Result() As Boolean
        Get
            Return _Result
        End Get
        Set(ByVal Value As Boolean)
            _Result = Value
        End Set
    End Property
    Private _ReturnValue As String
    Public Property ReturnValue() As String
        Get
            If _ReturnValue Is Nothing Then _ReturnValue = ""
            Return _ReturnValue
        End Get
        Set(ByVal Value As String)
            _ReturnValue = Value
        End Set
    End Property
    Private _Remark As String
    Public Property Remark() As String
        Get
            If _Remark Is Nothing Then _Remark = ""
            Return _Remark
        End Get
        Set(ByVal Value As String)
            _Remark = Value
        End Set
    End Property
End Class
