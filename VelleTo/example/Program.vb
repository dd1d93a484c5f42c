Imports System.IO

''' <summary>
''' What the store's PDV does with VelleTo.dll: loads the COM server, creates its classes by
''' ProgId, gives them the till's folder and runs jobs through late binding.
''' Usage: VelleToHost [till folder]   (default: ./pdv beside the program)
''' </summary>
Module Program

    Sub Main(args As String())
        Dim pastaPDV As String = If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "pdv"))
        Directory.CreateDirectory(pastaPDV)
        ' The PDV loads the COM servers it uses (on Windows, registration does this).
        Reflection.Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VelleTo.dll"))
        Reflection.Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "vbRichClient5.dll"))

        ' The till's own database, written through the SQLite COM class the PDV uses.
        Dim cn As Object = CreateObject("vbRichClient5.cConnection")
        cn.OpenDB(pastaPDV & "\cfe.db3", "", True)
        cn.Execute("CREATE TABLE IF NOT EXISTS parametro (pr_chave TEXT PRIMARY KEY, pr_valor TEXT)")
        cn.Execute("REPLACE INTO parametro VALUES ('PDV_NOME', 'CAIXA 01')")

        Dim wsPDV As Object = CreateObject("VelleTo.clsWsPDV")
        wsPDV.DefinirAppPath(pastaPDV, pastaPDV, "1")

        Dim plugin As Object = CreateObject("VelleTo.clsPlugin")
        Console.WriteLine("LerNomePDV(PDV_NOME) = " & plugin.LerNomePDV("parametro", "pr_chave = 'PDV_NOME'", "pr_valor", "C", "cfe.db3"))
        Console.WriteLine("FormatABNT(1234,5) = " & plugin.FormatABNT("1234,5"))
        Console.WriteLine("Base64Encode(VelleTo) = " & plugin.Base64Encode("VelleTo"))

        ' An NFC-e receipt on the Bematech printer (a stand-in: the text goes to impressora/Bematech.txt).
        Dim impressora As Object = CreateObject("VelleTo.clsBematechNF")
        Dim ret As Integer = impressora.ImprimirXMLVenda(XmlExemplo(), "Via do Consumidor", "COM1", 2)
        Console.WriteLine("ImprimirXMLVenda = " & ret)
        Dim arquivo = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "impressora", "Bematech.txt")
        If File.Exists(arquivo) Then Console.WriteLine(File.ReadAllText(arquivo))
    End Sub

    Private Function XmlExemplo() As String
        Return "<nfeProc xmlns=""http://www.portalfiscal.inf.br/nfe""><NFe><infNFe Id=""NFe41240112345678000190650010000000571000000579"" versao=""4.00"">" &
               "<ide><serie>1</serie><nNF>57</nNF><dhEmi>2024-01-15T10:30:00-03:00</dhEmi><tpAmb>2</tpAmb><tpEmis>1</tpEmis></ide>" &
               "<emit><CNPJ>12345678000190</CNPJ><xNome>MERCADO EXEMPLO LTDA</xNome><enderEmit><xLgr>RUA A</xLgr><nro>10</nro><xMun>CURITIBA</xMun><UF>PR</UF></enderEmit><IE>1234567890</IE></emit>" &
               "<det nItem=""1""><prod><cProd>789</cProd><xProd>ARROZ 5KG</xProd><uCom>UN</uCom><qCom>2.0000</qCom><vUnCom>25.00</vUnCom><vProd>50.00</vProd></prod></det>" &
               "<total><ICMSTot><vNF>50.00</vNF></ICMSTot></total><pag><detPag><tPag>01</tPag><vPag>50.00</vPag></detPag></pag></infNFe>" &
               "<infNFeSupl><qrCode>http://127.0.0.1/qrcode?p=41240112345678000190650010000000571000000579|2|2|1|ABC</qrCode><urlChave>http://127.0.0.1/consulta</urlChave></infNFeSupl></NFe>" &
               "<protNFe><infProt><nProt>141240000000001</nProt><dhRecbto>2024-01-15T10:30:05-03:00</dhRecbto></infProt></protNFe></nfeProc>"
    End Function

End Module
