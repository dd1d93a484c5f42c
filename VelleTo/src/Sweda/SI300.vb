' Declares entry points in the native SI300.DLL printer library and adds Windows Forms helpers
' that turn the library's integer result codes into message boxes. All calls are static, so no
' state is kept in managed code; any port, code page or drawer setting lives on the native side.
' Codes are interpreted the same way in all three helpers: 1 is a success, 0 is a lost printer
' connection, -99 is an invalid parameter, and -8 is an image that could not be found.
Imports System.Runtime.InteropServices
Imports System.Text
Namespace Sweda
''' <summary>
''' Friend and fully Shared, so it is only used as a static gateway within this assembly and never
''' instantiated.
''' </summary>
Friend Class SI300

    ''' <summary>
    ''' Every import uses Cdecl, so the caller cleans the stack; a convention that disagreed with
    ''' the DLL's exports would corrupt the stack. No CharSet is given, so String arguments go out
    ''' as ANSI text.
    ''' </summary>
    <DllImport("SI300.DLL", EntryPoint:="SI300_eBuscarPortaVelocidade", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SI300_eBuscarPortaVelocidade() As IntPtr
    End Function

    <DllImport("SI300.DLL", EntryPoint:="SI300_rConsultaStatusImpressora", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SI300_rConsultaStatusImpressora(indice As String, retorno As String, ByRef ret As String) As Integer
    End Function

    <DllImport("SI300.DLL", EntryPoint:="SI300_rStatusGuilhotina", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SI300_rStatusGuilhotina() As Integer
    End Function

    <DllImport("SI300.DLL", EntryPoint:="SI300_rStatusDocumento", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SI300_rStatusDocumento() As Integer
    End Function

    <DllImport("SI300.DLL", EntryPoint:="SI300_fecharPorta", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SI300_fecharPorta() As Integer
    End Function

    <DllImport("SI300.DLL", EntryPoint:="SI300_regEnterFinal", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SI300_regEnterFinal(valor As String) As Integer
    End Function

    <DllImport("SI300.DLL", EntryPoint:="SI300_regTabulacao", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SI300_regTabulacao(tab As String) As Integer
    End Function

    <DllImport("SI300.DLL", EntryPoint:="SI300_regPortaComunicacao", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SI300_regPortaComunicacao(porta As StringBuilder) As Integer
    End Function

    <DllImport("SI300.DLL", EntryPoint:="SI300_regCodePageAutomatico", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SI300_regCodePageAutomatico(value As String) As Integer
    End Function

    <DllImport("SI300.DLL", EntryPoint:="SI300_regModoGaveta", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SI300_regModoGaveta(status As String) As Integer
    End Function

    <DllImport("SI300.DLL", EntryPoint:="SI300_iAcionarGaveta", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SI300_iAcionarGaveta() As Integer
    End Function

    <DllImport("SI300.DLL", EntryPoint:="SI300_iImprimirTexto", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SI300_iImprimirTexto(texto As String, tamanho As Integer) As Integer
    End Function


    <DllImport("SI300.DLL", EntryPoint:="SI300_iImprimirImagem", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SI300_iImprimirImagem(arq As String) As Integer
    End Function

    <DllImport("SI300.DLL", EntryPoint:="SI300_iCarregarBMPMemoria", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SI300_iCarregarBMPMemoria(pszpath As String, tipo As Integer) As Integer
    End Function

    <DllImport("SI300.DLL", EntryPoint:="SI300_iImprimirBMPMemoria", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SI300_iImprimirBMPMemoria() As Integer
    End Function

    <DllImport("SI300.DLL", EntryPoint:="SI300_iImprimirArquivo", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SI300_iImprimirArquivo(pszPath As String) As Integer
    End Function

    ''' <summary>
    ''' The drawer state is written back through the ByRef pointer, while the function's return
    ''' value stays the command result code.
    ''' </summary>
    <DllImport("SI300.DLL", EntryPoint:="SI300_rStatusGaveta", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SI300_rStatusGaveta(ByRef status As Integer) As Integer
    End Function

    <DllImport("SI300.DLL", EntryPoint:="SI300_iImprimirXML", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SI300_iImprimirXML(pszPath As String, ptAutorizacao As String, dhRecto As String, tpCupom As Integer, CIDTOKEN As String, CSC As String, viaEstabelecimento As Integer, Endereco As Boolean) As Integer
    End Function

    ''' <summary>
    ''' Sends a fixed markup string with a length of 0 and reports only failures.
    ''' </summary>
    Public Shared Sub ImprimirTexto()
        ' Codes other than 0 and -99, including 1, show no message.
        Dim ret As Integer = SI300_iImprimirTexto("<sl>1</sl><gui></gui>", 0)

        If ret = 0 Then
            System.Windows.Forms.MessageBox.Show("Erro: Sem comunicação com a Impressora", "Resposta da DLL", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error, System.Windows.Forms.MessageBoxDefaultButton.Button3)
        End If
        ' Separate If blocks rather than ElseIf are harmless here because the tested values
        ' exclude each other, so at most one box appears.
        If ret = -99 Then
            System.Windows.Forms.MessageBox.Show("Parâmetro Inválido", "Resposta da DLL", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information, System.Windows.Forms.MessageBoxDefaultButton.Button3)
        End If
    End Sub

    ''' <summary>
    ''' For general commands: all three codes 1, -99 and 0 get a box, with 1 confirming success. Any
    ''' other value is silent, so -8 passed here shows nothing.
    ''' </summary>
    Public Shared Sub AnalisaRetorno(retorno As Integer)
        If retorno = 1 Then
            System.Windows.Forms.MessageBox.Show("Comando OK", "Resposta do Sistema", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
        End If
        If retorno = -99 Then
            System.Windows.Forms.MessageBox.Show("Parâmetro Inválido", "Resposta do Sistema", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        End If
        If retorno = 0 Then
            System.Windows.Forms.MessageBox.Show("Erro: Sem comunicação com a Impressora", "Resposta do Sistema", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        End If
    End Sub

    ''' <summary>
    ''' For image printing: it never confirms success and adds the -8 image-not-found case. For
    ''' example, ret = -8 shows only the image message, and ret = 1 shows nothing.
    ''' </summary>
    Public Shared Sub AnalisaErro(ret As Integer)
        If ret = -99 Then
            System.Windows.Forms.MessageBox.Show("Parâmetro Inválido", "Resposta do Sistema", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        End If
        If ret = 0 Then
            System.Windows.Forms.MessageBox.Show("Erro: Sem comunicação com a Impressora", "Resposta do Sistema", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        End If
        ' This is the only helper that checks -8, so image-loading calls should route their result
        ' here to have that failure shown.
        If ret = -8 Then
            System.Windows.Forms.MessageBox.Show("Erro: Não foi possível localizar a Imagem !", "Resposta do Sistema", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        End If
    End Sub

End Class
End Namespace
