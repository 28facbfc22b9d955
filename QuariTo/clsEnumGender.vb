' Supplies two fixed gender codes as text: Female returns "0" and Male returns "1"; both are
' shared and keep no state.
Option Compare Text
Option Explicit On
Option Strict On
<Serializable(), DebuggerNonUserCode(), System.ComponentModel.DesignerCategory("ZALRAVEX")> _
Public Class clsEnumGender
    Public Shared ReadOnly Property Female() As String
        Get
            Return "0"
        End Get
    End Property

    Public Shared ReadOnly Property Male() As String
        Get
            Return "1"
        End Get
    End Property

End Class
