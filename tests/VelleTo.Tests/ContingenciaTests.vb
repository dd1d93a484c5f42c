Imports System.IO
Imports VelleTo

Public Class ContingenciaTests

    <Fact>
    Public Sub EnviarContingencia_arquiva_pendentes_e_arquivos_invalidos()
        Using pasta As New PastaPDV()
            Dim contingencia = Path.Combine(pasta.Caminho, "nfce", "contingencia")
            Directory.CreateDirectory(contingencia)
            File.WriteAllText(Path.Combine(contingencia, "NFCe0001_PENDENTE.xml.001"), "<NFe/>")
            File.WriteAllText(Path.Combine(contingencia, "NFCe0002.xml.001"), "<NFe><infNFe>")
            File.WriteAllText(Path.Combine(contingencia, "NFCe0003.xml.001"), "")
            Dim dia = Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00")

            Assert.True(New clsNFCe().EnviarContingencia(pasta.Caminho & "\nfce\contingencia", False))

            Assert.Empty(Directory.GetFiles(contingencia))
            Assert.True(File.Exists(pasta.Caminho & "\nfce\contingencia\NaoProcessados\" & dia & "\NFCe0001_PENDENTE.xml.001"))
            Assert.True(File.Exists(pasta.Caminho & "\nfce\contingencia\ERROS\" & dia & "\ARQ_INV\NFCe0002.xml.001"))
            Assert.True(File.Exists(pasta.Caminho & "\nfce\contingencia\ERROS\" & dia & "\ARQ_INV\NFCe0003.xml.001"))
        End Using
    End Sub

    <Fact>
    Public Sub EnviarContingencia_mantem_a_nota_que_nao_pode_ser_copiada_para_a_pasta_de_erros()
        Using pasta As New PastaPDV()
            Dim contingencia = Path.Combine(pasta.Caminho, "nfce", "contingencia")
            Directory.CreateDirectory(contingencia)
            ' A file where the ERROS folder would go: the copy to the error folder fails.
            File.WriteAllText(Path.Combine(contingencia, "ERROS"), "")
            File.WriteAllText(Path.Combine(contingencia, "NFCe0003.xml.001"), "")

            Assert.True(New clsNFCe().EnviarContingencia(pasta.Caminho & "\nfce\contingencia", False))

            Assert.True(File.Exists(Path.Combine(contingencia, "NFCe0003.xml.001")))
        End Using
    End Sub

End Class
