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

    ''' <summary>The back office's processor of replies, called late-bound; counts the receipts it gets.</summary>
    Public Class ProcessarXML
        Public Chamadas As Integer
        Public Sub Processar_NFCe(xml As String, tipo As Integer, nNF As Long, empresa As Integer, caixa As Integer, dataMov As String)
            Chamadas += 1
        End Sub
    End Class

    Public Class EmpresaLoja
        Inherits AutorizacaoTests.Empresa
        Public emp_codigo As Integer = 1
    End Class

    <Fact>
    Public Sub ResolverPendentesChave_inutiliza_e_processa_o_numero_uma_vez()
        Const Chave As String = "41240112345678000190650010000000571123456785"
        Using pasta As New PastaPDV(),
              consulta As New ServidorLocal(AutorizacaoTests.Sefaz("NFeConsultaProtocolo4", "<retConsSitNFe versao=""4.00""><tpAmb>2</tpAmb><cStat>562</cStat><xMotivo>Rejeicao: Codigo numerico difere</xMotivo><cUF>41</cUF><chNFe>" & Chave & "</chNFe></retConsSitNFe>"), 18504),
              inutilizacao As New ServidorLocal(AutorizacaoTests.Sefaz("NFeInutilizacao4", "<retInutNFe versao=""4.00""><infInut><tpAmb>2</tpAmb><cStat>102</cStat><xMotivo>Inutilizacao de numero homologado</xMotivo>" &
                "<cUF>41</cUF><ano>24</ano><CNPJ>12345678000190</CNPJ><mod>65</mod><serie>1</serie><nNFIni>57</nNFIni><nNFFin>57</nNFFin><nProt>141240000000099</nProt></infInut></retInutNFe>"), 18505)
            StatusServicoTests.CriarBaseNFe(pasta.Caminho, inutilizacao.Endereco & "/ws/NFeInutilizacao4.asmx", "NfeInutilizacao")
            Using cn As New Data.SQLite.SQLiteConnection("Data Source=" & Path.Combine(pasta.Caminho, "nfe.db3") & ";Version=3;")
                cn.Open()
                Call New Data.SQLite.SQLiteCommand("INSERT INTO SefazWSUrls VALUES (2, 'NfeConsultaProtocolo', '4.00', '" & consulta.Endereco & "/ws/NFeConsultaProtocolo4.asmx', 'PR', '2', '65', 'NFeConsultaProtocolo4', '', '', '')", cn).ExecuteNonQuery()
            End Using
            AutorizacaoTests.CriarCertificado(pasta.Caminho)
            Dim nfce As New clsNFCe() With {.TipoAmbiente = "2", .TimeOutTransmissao = "5"}
            Dim processador As New ProcessarXML

            Assert.True(nfce.ResolverPendentesChave(New Dictionary(Of String, String) From {{"caixa", "1"}, {"serie", "1"}, {"NumNFCe", "57"}, {"tipoconsulta", "1"}, {"chaveNFCe", Chave}},
                                                    New EmpresaLoja, objProcessarXML:=processador))

            Assert.Equal(1, processador.Chamadas)
        End Using
    End Sub

End Class
