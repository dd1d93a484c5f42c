' Test form that calls the NFC-e web service methods of clsNFCe and shows the returned cStat and
' xMotivo in a message box. Form1_Load binds the certificate list to the combo, and the status
' query depends on that list for its certificate.
Imports VelleTo.NFeLib.Funcoes

Public Class Form1

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim clsnfe As New clsNFCe
        Dim retorno As New LinearEstruturaXML.NFE.BaseNF.Servicos.Status.retConsStatServ

        ' Uses whichever certificate the combo holds; retorno is passed in to be filled by the
        ' call.
        clsnfe.wsStatusServico(cmbCertificado.SelectedItem, retorno, "PR", "65", "", "4.00")

        ' The ?. operator gives Nothing when retorno is Nothing, so the message then shows only "
        ' - " instead of throwing.
        MsgBox(retorno?.cStat & " - " & retorno?.xMotivo)
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        cmbCertificado.DataSource = CertificadoDigital.ListaCertificado

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Dim clsnfe As New clsNFCe
        Dim docXML As New System.Xml.XmlDocument
        Dim retorno As New LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe

        ' wsAutorizacao receives this document's InnerXml, so the file's markup is sent as a
        ' string.
        docXML.Load("C:\Projetos\PDVBeltaro_RC\NFCe\EnvioXMlNFCe\21-10-2015\NFCe000074.xml")


        clsnfe.wsAutorizacao(docXML.InnerXml,
                              retorno, "PR",
                              "65", Nothing, "",
                              "",
                              "",
                              False,
                              False, "4.00",
                              Nothing, "")

        MsgBox(retorno?.cStat & " - " & retorno?.xMotivo)
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim clsnfe As New clsNFCe

        ' The message comes from a newly constructed retEnvEvento, so no service call feeds it.
        MsgBox(New LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.retEnvEvento().xMotivo)
    End Sub
End Class
