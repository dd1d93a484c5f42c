''' <summary>
''' Kinds of message box (clsPlugin.MsgBox's iTipoTela): YesNo shows ENTRA/ESC, Ok only ENTRA.
''' </summary>
Public Class frmMsgBox
    Inherits FrmMsg

    Public Enum Command
        YesNo = 0
        Ok = 1
    End Enum
End Class
