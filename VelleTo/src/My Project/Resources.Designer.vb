Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The library's images. gif_atencao_animado (FrmAlerta) is a blank placeholder: the image
    ''' is not in the repository.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Friend ReadOnly Property gif_atencao_animado() As Global.System.Drawing.Bitmap
            Get
                Return New Global.System.Drawing.Bitmap(568, 48)
            End Get
        End Property
    End Module
End Namespace
