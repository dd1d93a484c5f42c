Imports System.IO
Imports System.Text.RegularExpressions

Public Class AutorizacaoTests

    ''' <summary>The till's company object, read late-bound by clsNFCe.</summary>
    Public Class Empresa
        Public cnpj As String = "12345678000190"
        Public uf As String = "PR"
        Public cert_tipo As Integer = 0
        Public cert_serial As String = ""
        Public cert_pass As String = ""
        Public CSC As String = "CSC123"
        Public idToken As String = "000001"
    End Class

    Private Const Chave As String = "41240112345678000190650010000000571123456785"

    Private Shared Function Item(n As Integer, produto As String) As String
        Return "<det nItem=""" & n & """><prod><cProd>100" & n & "</cProd><cEAN>SEM GTIN</cEAN><xProd>" & produto & "</xProd><NCM>22021000</NCM><CFOP>5102</CFOP>" &
               "<uCom>UN</uCom><qCom>1.0000</qCom><vUnCom>2.50</vUnCom><vProd>2.50</vProd><cEANTrib>SEM GTIN</cEANTrib><uTrib>UN</uTrib><qTrib>1.0000</qTrib><vUnTrib>2.50</vUnTrib><indTot>1</indTot></prod>" &
               "<imposto><ICMS><ICMS00><orig>0</orig><CST>00</CST><modBC>3</modBC><vBC>2.50</vBC><pICMS>18.00</pICMS><vICMS>0.45</vICMS></ICMS00></ICMS></imposto></det>"
    End Function

    Private Shared ReadOnly XmlNFCe As String =
        "<NFe xmlns=""http://www.portalfiscal.inf.br/nfe""><infNFe Id=""NFe" & Chave & """ versao=""4.00""><ide><cUF>41</cUF><cNF>12345678</cNF><natOp>VENDA</natOp>" &
        "<mod>65</mod><serie>1</serie><nNF>57</nNF><dhEmi>2024-01-15T10:30:00-03:00</dhEmi><tpNF>1</tpNF><idDest>1</idDest><cMunFG>4106902</cMunFG><tpImp>4</tpImp>" &
        "<tpEmis>1</tpEmis><cDV>5</cDV><tpAmb>2</tpAmb><finNFe>1</finNFe><indFinal>1</indFinal><indPres>1</indPres><procEmi>0</procEmi><verProc>1.0</verProc></ide>" &
        "<emit><CNPJ>12345678000190</CNPJ><xNome>MERCADO EXEMPLO</xNome><enderEmit><xLgr>RUA A</xLgr><nro>1</nro><xBairro>CENTRO</xBairro><cMun>4106902</cMun>" &
        "<xMun>CURITIBA</xMun><UF>PR</UF><CEP>80000000</CEP></enderEmit><IE>1234567890</IE><CRT>3</CRT></emit>" & Item(1, "ARROZ") & Item(2, "FEIJAO") &
        "<total><ICMSTot><vBC>5.00</vBC><vICMS>0.90</vICMS><vICMSDeson>0.00</vICMSDeson><vFCP>0.00</vFCP><vBCST>0.00</vBCST><vST>0.00</vST><vFCPST>0.00</vFCPST>" &
        "<vFCPSTRet>0.00</vFCPSTRet><vProd>5.00</vProd><vFrete>0.00</vFrete><vSeg>0.00</vSeg><vDesc>0.00</vDesc><vII>0.00</vII><vIPI>0.00</vIPI><vIPIDevol>0.00</vIPIDevol>" &
        "<vPIS>0.00</vPIS><vCOFINS>0.00</vCOFINS><vOutro>0.00</vOutro><vNF>5.00</vNF></ICMSTot></total><transp><modFrete>9</modFrete></transp>" &
        "<pag><detPag><tPag>01</tPag><vPag>5.00</vPag></detPag></pag></infNFe></NFe>"

    Private Const RespostaSefaz As String =
        "<soap:Envelope xmlns:soap=""http://www.w3.org/2003/05/soap-envelope""><soap:Body><nfeResultMsg xmlns=""http://www.portalfiscal.inf.br/nfe/wsdl/NFeAutorizacao4"">" &
        "<retEnviNFe versao=""4.00"" xmlns=""http://www.portalfiscal.inf.br/nfe""><tpAmb>2</tpAmb><verAplic>PR4.00</verAplic><cStat>104</cStat><xMotivo>Lote processado</xMotivo>" &
        "<cUF>41</cUF><dhRecbto>2024-01-15T10:30:05-03:00</dhRecbto><protNFe versao=""4.00""><infProt><tpAmb>2</tpAmb><verAplic>PR4.00</verAplic><chNFe>" & Chave & "</chNFe>" &
        "<dhRecbto>2024-01-15T10:30:05-03:00</dhRecbto><nProt>141240000000057</nProt><digVal>AAAA</digVal><cStat>100</cStat><xMotivo>Autorizado o uso da NF-e</xMotivo></infProt></protNFe>" &
        "</retEnviNFe></nfeResultMsg></soap:Body></soap:Envelope>"

    ' The company's A1 certificate beside the till (file.pfx, empty password), made with openssl.
    Private Shared Sub CriarCertificado(pasta As String)
        Dim openssl = Process.Start(New ProcessStartInfo("sh",
            "-c ""openssl req -x509 -newkey rsa:2048 -nodes -days 365 -subj '/CN=MERCADO EXEMPLO:12345678000190' -keyout k.pem -out c.pem 2>/dev/null" &
            " && openssl pkcs12 -export -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -passout pass: -inkey k.pem -in c.pem -out file.pfx""") With {
            .WorkingDirectory = pasta, .UseShellExecute = False})
        openssl.WaitForExit()
    End Sub

    <Fact>
    Public Sub wsAutorizacao_sem_servico_assina_envia_a_sefaz_da_uf_e_devolve_a_nota_com_protocolo_e_qrcode()
        Using pasta As New PastaPDV(), servidor As New ServidorLocal(RespostaSefaz)
            StatusServicoTests.CriarBaseNFe(pasta.Caminho, servidor.Endereco & "/ws/NFeAutorizacao4.asmx", "NFeAutorizacao")
            CriarCertificado(pasta.Caminho)
            ' As the till does: the class by its ProgId, called late-bound, with no service object.
            Dim nfce As Object = CreateObject("VelleTo.clsNFCe")
            nfce.TipoAmbiente = "2"
            nfce.TimeOutTransmissao = "5"
            Dim retorno As Object = Nothing, xml As String = "", erros As String = ""

            Assert.True(nfce.wsAutorizacao(XmlNFCe, retorno, "PR", "65", New Empresa, xml, erros, "", True, False, "4.00", Nothing, "http://127.0.0.1/qrcode?"), erros)

            Dim enviado = servidor.Pedidos.Single().Item3
            Assert.Equal(2, Regex.Matches(enviado, "<det nItem=").Count)
            Assert.Contains("<SignatureValue>", enviado)
            Assert.Contains("<nProt>141240000000057</nProt>", xml)
            Assert.Contains("<qrCode><![CDATA[http://127.0.0.1/qrcode?p=" & Chave & "|2|2|1|", xml)
        End Using
    End Sub

End Class
