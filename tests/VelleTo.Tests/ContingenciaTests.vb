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

    <Fact>
    Public Sub ResolverPendentes_arquiva_o_xml_invalido_na_pasta_do_dia()
        Using pasta As New PastaPDV()
            Dim pendentes = Path.Combine(pasta.Caminho, "nfce", "pendentes")
            Directory.CreateDirectory(pendentes)
            File.WriteAllText(Path.Combine(pendentes, "NFCe0002_PENDENTE.xml.001"), "<NFe><infNFe>")

            Assert.True(New clsNFCe().ResolverPendentes(pasta.Caminho & "\nfce\pendentes", New AutorizacaoTests.Empresa, "1", 1))

            Assert.True(File.Exists(pasta.Caminho & "\nfce\pendentes\ERROS\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00") & "\ARQ_INV\NFCe0002_PENDENTE.xml.001"))
        End Using
    End Sub

    <Fact>
    Public Sub EnviarArquivoWS_le_a_data_de_emissao_de_arquivo_XML_em_maiusculas()
        Using pasta As New PastaPDV(), servidor As New ServidorLocal("""OK""", 18502)
            File.WriteAllText(Path.Combine(pasta.Caminho, "NFCE57.XML"), "<NFe xmlns=""http://www.portalfiscal.inf.br/nfe""><infNFe Id=""NFe41240112345678000190650010000000571123456785"" versao=""4.00"">" &
                "<ide><cUF>41</cUF><cNF>12345678</cNF><natOp>VENDA</natOp><mod>65</mod><serie>1</serie><nNF>57</nNF><dhEmi>2024-01-15T10:30:00-03:00</dhEmi></ide></infNFe></NFe>")

            Call New clsNFCe().EnviarArquivoWS(pasta.Caminho, servidor.Endereco, 1, "XML_CONT", 1)

            Assert.Equal("2024-01-15 10:30:00", Newtonsoft.Json.Linq.JObject.Parse(servidor.Pedidos.Single().Item3)("dataxml").ToString)
        End Using
    End Sub

End Class
