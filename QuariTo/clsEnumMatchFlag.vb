' Supplies two fixed match-result codes as text: Fail returns "0" and Success returns "1"; both
' are shared and keep no state.
Option Compare Text
Option Explicit On
Option Strict On
<Serializable(), DebuggerNonUserCode(), System.ComponentModel.DesignerCategory("ZALRAVEX")> _
Public Class clsEnumMatchFlag
    Public Shared ReadOnly Property Fail() As String
        Get
            Return "0"
        End Get
    End Property

    Public Shared ReadOnly Property Success() As String
        Get
            Return "1"
        End Get
    End Property

End Class
