''' <summary>
''' Supplies three fixed relative folder paths under UploadImages, one for each image category. Each
''' path starts and ends with a backslash, so a file name can follow without adding a separator.
''' </summary>
<Serializable()> _
<System.ComponentModel.DesignerCategory("ZALRAVEX")> _
<DebuggerNonUserCode()> _
Public Class clsEnumRelationImageDir
    Public Shared ReadOnly Property Check() As String
        Get
            Return "\UploadImages\Check\"
        End Get
    End Property
    Public Shared ReadOnly Property Material() As String
        Get
            Return "\UploadImages\Material\"
        End Get
    End Property
    Public Shared ReadOnly Property WiringBoard() As String
        Get
            Return "\UploadImages\WiringBoard\"
        End Get
    End Property
End Class
