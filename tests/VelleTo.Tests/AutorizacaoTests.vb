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

    Friend Shared ReadOnly XmlNFCe As String =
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
    Friend Shared Sub CriarCertificado(pasta As String, Optional extensao As String = "")
        Dim openssl = Process.Start(New ProcessStartInfo("sh",
            "-c ""openssl req -x509 -newkey rsa:2048 -nodes -days 365 -subj '/CN=MERCADO EXEMPLO:12345678000190' " & extensao & " -keyout k.pem -out c.pem 2>/dev/null" &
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

    Friend Shared Function Sefaz(servico As String, corpo As String) As String
        Return "<soap:Envelope xmlns:soap=""http://www.w3.org/2003/05/soap-envelope""><soap:Body><nfeResultMsg xmlns=""http://www.portalfiscal.inf.br/nfe/wsdl/" & servico & """>" &
               corpo.Insert(corpo.IndexOf(">"), " xmlns=""http://www.portalfiscal.inf.br/nfe""") & "</nfeResultMsg></soap:Body></soap:Envelope>"
    End Function

    Friend Const ProtNFe As String = "<protNFe versao=""4.00""><infProt><tpAmb>2</tpAmb><chNFe>" & Chave & "</chNFe><dhRecbto>2024-01-15T10:30:05-03:00</dhRecbto>" &
        "<nProt>141240000000057</nProt><cStat>100</cStat><xMotivo>Autorizado o uso da NF-e</xMotivo></infProt></protNFe>"

    Friend Shared Function ClasseNFCe(pasta As PastaPDV) As Object
        CriarCertificado(pasta.Caminho)
        Dim nfce As Object = CreateObject("VelleTo.clsNFCe")
        nfce.DefinirParamWS(2, 5000)
        Return nfce
    End Function

    <Fact>
    Public Sub wsAutAssincrono_envia_o_lote_e_consulta_o_recibo()
        Using pasta As New PastaPDV(),
              lote As New ServidorLocal(Sefaz("NFeAutorizacao4", "<retEnviNFe versao=""4.00""><tpAmb>2</tpAmb><cStat>103</cStat><xMotivo>Lote recebido com sucesso</xMotivo><infRec><nRec>411000000000777</nRec></infRec></retEnviNFe>")),
              recibo As New ServidorLocal(Sefaz("NFeRetAutorizacao4", "<retConsReciNFe versao=""4.00""><tpAmb>2</tpAmb><nRec>411000000000777</nRec><cStat>104</cStat><xMotivo>Lote processado</xMotivo>" & ProtNFe & "</retConsReciNFe>"))
            StatusServicoTests.CriarBaseNFe(pasta.Caminho, lote.Endereco & "/ws/NFeAutorizacao4.asmx", "NFeAutorizacao")
            Using cn As New Data.SQLite.SQLiteConnection("Data Source=" & Path.Combine(pasta.Caminho, "nfe.db3") & ";Version=3;")
                cn.Open()
                Call New Data.SQLite.SQLiteCommand("INSERT INTO SefazWSUrls VALUES (2, 'NFeRetAutorizacao', '4.00', '" & recibo.Endereco & "/ws/NFeRetAutorizacao4.asmx', 'PR', '2', '65', 'NFeRetAutorizacao4', '', '', '')", cn).ExecuteNonQuery()
            End Using
            Dim retorno As Object = Nothing, xml As String = XmlNFCe, erros As String = ""

            Assert.True(ClasseNFCe(pasta).wsAutAssincrono(xml, retorno, "PR", "65", New Empresa, "", erros), erros)

            Assert.Equal(2, Regex.Matches(lote.Pedidos.Single().Item3, "<det nItem=").Count)
            Assert.Contains("<nRec>411000000000777</nRec>", recibo.Pedidos.Single().Item3)
        End Using
    End Sub

    <Fact>
    Public Sub IniciaMonitor_envia_a_contingencia_da_pasta_do_pdv_com_o_ambiente_dado()
        Using pasta As New PastaPDV(), servidor As New ServidorLocal(RespostaSefaz)
            StatusServicoTests.CriarBaseNFe(pasta.Caminho, servidor.Endereco & "/ws/NFeAutorizacao4.asmx", "NFeAutorizacao")
            VelleTo.mdlGeral.ExecutaSQL("CREATE TABLE dados_nfce (chavenfe TEXT, chavenfe_cont TEXT, protocolo TEXT, qtdrej INTEGER)")
            Dim contingencia = Path.Combine(pasta.Caminho, "nfce", "contingencia")
            Directory.CreateDirectory(contingencia)
            File.WriteAllText(Path.Combine(contingencia, "NFCe0057.xml.001"), XmlNFCe.Replace("<tpEmis>1</tpEmis>", "<tpEmis>9</tpEmis>"))

            Assert.True(ClasseNFCe(pasta).IniciaMonitor(pasta.Caminho, New Empresa, True, "1"))
            ' The monitor's worker takes the note out of the folder once it is done with it.
            For i = 1 To 80
                If Directory.GetFiles(contingencia).Length = 0 Then Exit For
                Threading.Thread.Sleep(250)
            Next

            Assert.Single(servidor.Pedidos)
            Assert.False(Directory.Exists(Path.Combine(contingencia, "ERROS")))
        End Using
    End Sub

    ''' <summary>The service object the monitor hands in: every send is answered with rejection 502.</summary>
    Public Class SefazRejeita
        Public Envios As Integer
        Public Function wsAutorizacao(xml As String, ByRef retorno As Object, uf As String, ByRef retXml As String, ByRef erros As String, modelo As String, emp As Object, tag As String, qr As Boolean, soAssinar As Boolean, layout As String) As Boolean
            Envios += 1
            If Envios > 5 Then Throw New InvalidOperationException("reenvio sem fim")
            retorno = New With {.cStat = "502", .xMotivo = "Rejeicao: Erro na Chave de Acesso"}
            Return True
        End Function
    End Class

    <Fact>
    Public Sub EnviarContingencia_corrige_a_chave_uma_vez_e_arquiva_a_nota_ainda_rejeitada()
        Using pasta As New PastaPDV()
            VelleTo.mdlGeral.ExecutaSQL("CREATE TABLE dados_nfce (chavenfe TEXT, chavenfe_cont TEXT, protocolo TEXT, qtdrej INTEGER)")
            Dim contingencia = Path.Combine(pasta.Caminho, "nfce", "contingencia")
            Directory.CreateDirectory(contingencia)
            File.WriteAllText(Path.Combine(contingencia, "NFCe0057.xml.001"), XmlNFCe)
            Dim sefaz As New SefazRejeita
            Dim envio = Threading.Tasks.Task.Run(Function()
                                                     Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("pt-BR")
                                                     Return New VelleTo.clsNFCe(sefaz).EnviarContingencia(contingencia, False, New Empresa, "1")
                                                 End Function)

            ' The corrected note is sent once more; a second rejection files it instead of looping.
            Assert.True(envio.Wait(30000))
            Assert.Equal(2, sefaz.Envios)
            Assert.True(File.Exists(Path.Combine(contingencia, "ERROS", Format(Date.Now.Date, "MM-yyyy"), "Dia-" & Format(Date.Now.Day, "00"), "502", "NFCe0057.xml.001")))
        End Using
    End Sub

    <Fact>
    Public Sub Corrir_XML_539_refaz_a_chave_e_assina_com_o_qrcode()
        Using pasta As New PastaPDV(), servidor As New ServidorLocal(Sefaz("NFeConsultaProtocolo4", "<retConsSitNFe versao=""4.00""><tpAmb>2</tpAmb><cStat>100</cStat><xMotivo>Autorizado o uso da NF-e</xMotivo><chNFe>" & Chave & "</chNFe>" & ProtNFe & "</retConsSitNFe>"))
            StatusServicoTests.CriarBaseNFe(pasta.Caminho, servidor.Endereco & "/ws/NFeConsultaProtocolo4.asmx", "NfeConsultaProtocolo")
            Dim status As Integer = 0, xml As String
            ' The till runs in pt-BR: the note's date is read back as dd/MM/yyyy.
            Dim cultura = Threading.Thread.CurrentThread.CurrentCulture
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("pt-BR")
            Try
                xml = ClasseNFCe(pasta).Corrir_XML(XmlNFCe.Replace("<tpEmis>1</tpEmis>", "<tpEmis>9</tpEmis>"), 539, "1", New Empresa, status)
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = cultura
            End Try

            Assert.Equal(100, status)
            Assert.Matches("<infNFeSupl><qrCode><!\[CDATA\[[^\]]*p=" & Chave & "\|2\|2\|1\|", xml)
            Assert.Contains("<SignatureValue>", xml)
        End Using
    End Sub

    <Fact>
    Public Sub wsDownloadXML_com_o_objeto_da_empresa_devolve_a_resposta_da_sefaz()
        Using pasta As New PastaPDV(), servidor As New ServidorLocal(Sefaz("NfeDownloadNF", "<retDownloadNFe versao=""1.00""><tpAmb>2</tpAmb><cStat>139</cStat><xMotivo>Pedido de Download processado</xMotivo></retDownloadNFe>"))
            StatusServicoTests.CriarBaseNFe(pasta.Caminho, servidor.Endereco & "/ws/NfeDownloadNF.asmx", "NfeDownloadNF")
            Dim retorno As Object = Nothing, xml As String = "", erros As String = ""

            Assert.True(ClasseNFCe(pasta).wsDownloadXML(Chave, "12345678000190", retorno, "PR", "65", New Empresa, xml, erros), erros)

            Assert.Equal("139", retorno.cStat)
            Assert.Contains("<xMotivo>Pedido de Download processado</xMotivo>", xml)
            Assert.Contains("<chNFe>" & Chave & "</chNFe>", servidor.Pedidos.Single().Item3)
        End Using
    End Sub

    <Fact>
    Public Sub CertDigCNPJ_le_o_cnpj_do_nome_icp_brasil_do_certificado()
        Using pasta As New PastaPDV()
            CriarCertificado(pasta.Caminho, "-addext 'subjectAltName=otherName:2.16.76.1.3.3;OCTETSTRING:12345678000190'")

            Assert.Equal("12345678000190", CreateObject("VelleTo.clsNFCe").CertDigCNPJ(New Empresa))
        End Using
    End Sub

    <Fact>
    Public Sub wsInutNFCe_guarda_o_procInutNFe_na_versao_do_leiaute()
        Using pasta As New PastaPDV(), servidor As New ServidorLocal(Sefaz("NFeInutilizacao4", "<retInutNFe versao=""4.00""><infInut><tpAmb>2</tpAmb><cStat>102</cStat><xMotivo>Inutilizacao de numero homologado</xMotivo>" &
                "<cUF>41</cUF><ano>24</ano><CNPJ>12345678000190</CNPJ><mod>65</mod><serie>1</serie><nNFIni>57</nNFIni><nNFFin>57</nNFFin><nProt>141240000000099</nProt></infInut></retInutNFe>"), 18503)
            StatusServicoTests.CriarBaseNFe(pasta.Caminho, servidor.Endereco & "/ws/NFeInutilizacao4.asmx", "NfeInutilizacao")
            CriarCertificado(pasta.Caminho)
            Dim nfce As Object = CreateObject("VelleTo.clsNFCe")
            nfce.TipoAmbiente = "2"
            nfce.TimeOutTransmissao = "5"
            Dim retorno As LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.retInutNFe = Nothing, xml As String = ""

            Assert.True(nfce.wsInutNFCe(New Empresa, retorno, "65", "1", "24", "57", "57", xml), xml)

            Assert.StartsWith("<procInutNFe versao=""4.00""", xml)
        End Using
    End Sub

    <Fact>
    Public Sub clsPAFECF_assina_o_elemento_pedido()
        Using pasta As New PastaPDV()
            CriarCertificado(pasta.Caminho)
            Dim erros As String = ""

            Assert.Contains("<SignatureValue>", New VelleTo.clsPAFECF().AssinarValidar("<Estoque><Produto>ARROZ</Produto></Estoque>", erros, New Empresa, 2, "Estoque"))
        End Using
    End Sub

End Class
