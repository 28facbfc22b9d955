''' <summary>
''' Supplies fixed relation-kind codes: "0" for wiring board, "1" for material, "2" for check and
''' "3" for check step. The values are strings rather than integers, so comparisons against them are
''' text comparisons.
''' </summary>
<Serializable()> _
<System.ComponentModel.DesignerCategory("ZALRAVEX")> _
<DebuggerNonUserCode()> _
Public Class clsEnumRelationType
    Public Shared ReadOnly Property WiringBoard() As String
        Get
            Return "0"
        End Get
    End Property
    Public Shared ReadOnly Property Material() As String
        Get
            Return "1"
        End Get
    End Property
    Public Shared ReadOnly Property Check() As String
        Get
            Return "2"
        End Get
    End Property
    Public Shared ReadOnly Property CheckStep() As String
        Get
            Return "3"
        End Get
    End Property
End Class
