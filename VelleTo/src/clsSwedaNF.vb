' Wraps the SI300 printer routines from the imported modules in a COM-visible class, with one
' method per routine. Each method stores the native return code in the shared field ret and
' returns it, or returns 0 when an exception is thrown. Text is styled with inline tags. XML and
' file printing go through temporary files.
Imports VelleTo.mdlSwedaNF
Imports VelleTo.mdlSIC
Imports System.Runtime.InteropServices
Imports System.Xml
<ComClass()> _
Public Class clsSwedaNF

    ''' <summary>
    ''' Holds the last native return code. All methods overwrite it.
    ''' </summary>
    Private ret As Int32

    Public Sub New()
        MyBase.New()
    End Sub

    Public Function AbrirPorta() As Object
        Try
            ret = SI300_eBuscarPortaVelocidade
            Return ret
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function FecharPorta() As Object
        Try
            ret = SI300_fecharPorta()
            Return ret
        Catch ex As Exception
            Return 0
        End Try

    End Function

    Public Function ImprimirXMLVenda(strXml As String, Optional iTipoExtrato As Integer = 0,
                                     Optional iViasEstab As Integer = 1, Optional strCSC As String = "",
                                     Optional strIdToken As String = "") As Object
        Try
            Dim xmlDoc As XmlDocument = New XmlDocument()
            xmlDoc.PreserveWhitespace = True
            xmlDoc.LoadXml(strXml)
            ' The native call takes a file path rather than XML content, so the parsed document is
            ' saved to xmlTmp.xml. PreserveWhitespace keeps the original spacing in that file. The
            ' file is deleted after the print call returns.
            xmlDoc.Save(AppPath & "\xmlTmp.xml")
            ret = SI300_iImprimirXML(AppPath & "\xmlTmp.xml", "", "", 0, strIdToken, strCSC, iViasEstab, True)
            Kill(AppPath & "\xmlTmp.xml")
            Return ret
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly)
            Return 0
        End Try
    End Function

    Public Function ImprimirArquivo(strPath As String) As Object
        Try
            ' Copies the source file to imp.txt in the startup folder, prints that copy, then
            ' deletes it. The caller's file is left as it was.
            FileCopy(strPath, Application.StartupPath & "\imp.txt")
            ret = SI300_iImprimirArquivo(Application.StartupPath & "\imp.txt")
            Kill(Application.StartupPath & "\imp.txt")
            Return ret
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function AcionarGaveta() As Object
        Try
            ret = SI300_iAcionarGaveta()
            Return ret
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function Status_Gaveta() As Integer
        Dim iRet As Integer

        Try
            SI300_rStatusGaveta(iRet)
            ' iRet comes back as a character code, and Chr plus ToInt32 parses it as a digit. For
            ' example, 49 gives "1", which gives 1. A code that is not a digit throws, so the
            ' message is shown and 0 is returned.
            Return Convert.ToInt32(Chr(iRet).ToString)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return (0)
    End Function

    Public Function Guilhotina() As Object
        Try
            ' The paper cut is sent as an empty gui tag through the text routine, with length 0.
            ret = SI300_iImprimirTexto("<gui></gui>", 0)
            Return ret
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function ImprimirTexto(strTexto As String, Optional bCond As Boolean = False, Optional bExpand As Boolean = False) As Object
        Try
            If bCond Then strTexto = "<c>" & strTexto & "</c>"
            ' Expanded wraps outside condensed. With both flags set, "abc" becomes
            ' "<e><c>abc</c></e>", and the length passed is 17.
            If bExpand Then strTexto = "<e>" & strTexto & "</e>"
            ret = SI300_iImprimirTexto(strTexto, Len(strTexto))
            Return ret
        Catch ex As Exception
            Return 0
        End Try
    End Function
End Class
