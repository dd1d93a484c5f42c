Imports System.IO

Public Class AutorizacaoAssincronaTests

    <Fact>
    Public Sub wsAutAssincrono_devolve_a_nota_com_o_protocolo_do_recibo()
        Using pasta As New PastaPDV(),
              lote As New ServidorLocal(AutorizacaoTests.Sefaz("NFeAutorizacao4", "<retEnviNFe versao=""4.00""><tpAmb>2</tpAmb><cStat>103</cStat><xMotivo>Lote recebido com sucesso</xMotivo><infRec><nRec>411000000000777</nRec></infRec></retEnviNFe>"), 19600),
              recibo As New ServidorLocal(AutorizacaoTests.Sefaz("NFeRetAutorizacao4", "<retConsReciNFe versao=""4.00""><tpAmb>2</tpAmb><nRec>411000000000777</nRec><cStat>104</cStat><xMotivo>Lote processado</xMotivo>" & AutorizacaoTests.ProtNFe & "</retConsReciNFe>"), 19601)
            StatusServicoTests.CriarBaseNFe(pasta.Caminho, lote.Endereco & "/ws/NFeAutorizacao4.asmx", "NFeAutorizacao")
            Using cn As New Data.SQLite.SQLiteConnection("Data Source=" & Path.Combine(pasta.Caminho, "nfe.db3") & ";Version=3;")
                cn.Open()
                Call New Data.SQLite.SQLiteCommand("INSERT INTO SefazWSUrls VALUES (2, 'NFeRetAutorizacao', '4.00', '" & recibo.Endereco & "/ws/NFeRetAutorizacao4.asmx', 'PR', '2', '65', 'NFeRetAutorizacao4', '', '', '')", cn).ExecuteNonQuery()
            End Using
            Dim retorno As Object = Nothing, xml As String = AutorizacaoTests.XmlNFCe, erros As String = "", retXml As String = ""

            Assert.True(AutorizacaoTests.ClasseNFCe(pasta).wsAutAssincrono(xml, retorno, "PR", "65", New AutorizacaoTests.Empresa, retXml, erros), erros)

            Assert.StartsWith("<nfeProc", retXml)
            Assert.Contains("<nProt>141240000000057</nProt>", retXml)
            Assert.Contains("Id=""NFe141240000000057""", retXml)
        End Using
    End Sub

End Class
