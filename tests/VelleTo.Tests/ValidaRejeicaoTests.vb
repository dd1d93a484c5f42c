Public Class ValidaRejeicaoTests

    ''' <summary>The service object the panel hands in: gives the state's consultation address.</summary>
    Public Class ServicoUrls
        Public Function GetUrl(tipo As Integer, uf As String) As String
            Return "http://127.0.0.1/consulta/" & uf
        End Function
    End Class

    <Fact>
    Public Sub wsAutorizacao_878_corrige_o_endereco_da_consulta_e_reenvia()
        Using pasta As New PastaPDV(), servidor As New ServidorLocal(AutorizacaoTests.Sefaz("NFeAutorizacao4", "<retEnviNFe versao=""4.00""><tpAmb>2</tpAmb><cStat>104</cStat><xMotivo>Lote processado</xMotivo>" &
                "<protNFe versao=""4.00""><infProt><tpAmb>2</tpAmb><cStat>878</cStat><xMotivo>Rejeicao: Endereco do site da UF da Consulta por chave de acesso diverge do previsto</xMotivo></infProt></protNFe></retEnviNFe>"))
            StatusServicoTests.CriarBaseNFe(pasta.Caminho, servidor.Endereco & "/ws/NFeAutorizacao4.asmx", "NFeAutorizacao")
            AutorizacaoTests.CriarCertificado(pasta.Caminho)
            Dim nfce As New VelleTo.clsNFCe(New ServicoUrls)
            nfce.DefinirParamWS(2, 5000)
            Dim retorno As Object = Nothing, xml As String = AutorizacaoTests.XmlNFCe, erros As String = ""

            nfce.wsAutorizacao(xml, retorno, "PR", "65", New AutorizacaoTests.Empresa, "", erros, "", True, False, "4.00", Nothing, "http://127.0.0.1/qrcode?")

            ' The rejected note is sent again, with the state's consultation address.
            Assert.True(servidor.Pedidos.Count > 1, String.Join(" | ", servidor.Pedidos.Select(Function(p) p.Item3.Length)))
            Assert.Contains("<urlChave>http://127.0.0.1/consulta/PR</urlChave>", servidor.Pedidos(1).Item3)
        End Using
    End Sub

End Class
