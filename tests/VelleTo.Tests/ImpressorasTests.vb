Imports System.IO

Public Class ImpressorasTests

    ' The printers' text files (the device stand-ins), beside the program.
    Private Shared Function Impresso(modelo As String) As String
        Return File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "impressora", modelo & ".txt"))
    End Function

    <Fact>
    Public Sub Sweda_abre_imprime_corta_e_abre_a_gaveta()
        Dim texto = "CUPOM " & Guid.NewGuid().ToString("N") & vbLf
        Dim impressora As Object = CreateObject("VelleTo.clsSwedaNF")

        Assert.NotEqual(0, impressora.AbrirPorta())
        Assert.Equal(1, impressora.ImprimirTexto(texto))
        Assert.Equal(1, impressora.Guilhotina())
        Assert.Equal(1, impressora.AcionarGaveta())
        Assert.Equal(0, impressora.Status_Gaveta())
        Assert.Equal(1, impressora.FecharPorta())

        Assert.Contains(texto & vbLf & "----- corte -----" & vbLf & "[GAVETA]" & vbLf, Impresso("Sweda"))
    End Sub

    <Fact>
    Public Sub Sweda_imprime_o_xml_da_nfce()
        Using pasta As New PastaPDV()
            Dim produto = "ARROZ " & Guid.NewGuid().ToString("N")
            Dim xml = "<NFe><infNFe Id=""NFe41240112345678000190650010000000571000000579"" versao=""4.00""><ide><nNF>57</nNF></ide>" &
                      "<det nItem=""1""><prod><xProd>" & produto & "</xProd></prod></det><det nItem=""2""><prod><xProd>FEIJAO</xProd></prod></det></infNFe></NFe>"
            ' A failure shows a message box, which would wait for a click: the call gets 20 s.
            Dim impressao = Threading.Tasks.Task.Run(Function() CreateObject("VelleTo.clsSwedaNF").ImprimirXMLVenda(xml))

            Assert.True(impressao.Wait(20000))
            Assert.Equal(1, CInt(impressao.Result))
            Assert.Contains("xProd: " & produto & vbLf & "xProd: FEIJAO" & vbLf, Impresso("Sweda"))
        End Using
    End Sub

    <Fact>
    Public Sub Epson_imprime_o_extrato_do_cfe_sat()
        Using pasta As New PastaPDV()
            Dim produto = "ARROZ " & Guid.NewGuid().ToString("N")
            Dim xml = "<CFe><infCFe Id=""CFe35240112345678000190590001234560000571234567"" versao=""0.08""><ide><nCFe>000057</nCFe></ide>" &
                      "<emit><CNPJ>12345678000190</CNPJ><xNome>MERCADO EXEMPLO LTDA</xNome></emit>" &
                      "<det nItem=""1""><prod><cProd>789</cProd><xProd>" & produto & "</xProd><qCom>2.0000</qCom><vProd>50.00</vProd></prod></det>" &
                      "<total><vCFe>50.00</vCFe></total></infCFe></CFe>"

            Assert.Equal(1, CInt(CreateObject("VelleTo.clsEpsonNF").ImprimirXMLSat(xml, False, "USB", False)))

            Assert.Contains("xProd: " & produto & vbLf & "qCom: 2.0000" & vbLf & "vProd: 50.00" & vbLf & "vCFe: 50.00" & vbLf, Impresso("Epson"))
        End Using
    End Sub

    <Fact>
    Public Sub Epson_devolve_9_quando_a_impressora_nao_imprime()
        Using pasta As New PastaPDV()
            ' The printer's file is a folder here, so the library's print call fails.
            Directory.CreateDirectory(Path.Combine(pasta.Caminho, "Epson.txt"))
            Environment.SetEnvironmentVariable("IMPRESSORA_NF_DIR", pasta.Caminho)
            Try
                Assert.Equal(9, CInt(CreateObject("VelleTo.clsEpsonNF").ImprimirXMLSat("<CFe><infCFe/></CFe>", False, "USB", False)))
            Finally
                Environment.SetEnvironmentVariable("IMPRESSORA_NF_DIR", Nothing)
            End Try
        End Using
    End Sub

End Class
