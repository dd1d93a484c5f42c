Imports System.Security.Cryptography
Imports System.Text
Imports VelleTo

Public Class ChaveQRCodeTests

    ' Modulo 11 written out independently: weights 2..9 from the right, 10 and 11 give 0.
    Private Shared Function DV(chave43 As String) As Integer
        Dim soma = 0, peso = 2
        For i = chave43.Length - 1 To 0 Step -1
            soma += (AscW(chave43(i)) - 48) * peso
            peso = If(peso = 9, 2, peso + 1)
        Next
        Dim r = 11 - (soma Mod 11)
        Return If(r >= 10, 0, r)
    End Function

    <Fact>
    Public Sub GerarChaveNFe_monta_os_campos_e_o_digito()
        Dim cNF As String = "123", cDV As Long
        Dim chave = mdlGeral.GerarChaveNFe(41, "12345678000190", 65, 1, 57, 1, cNF, cDV, "2024-01-15")

        Assert.Equal(44, chave.Length)
        Assert.Equal("41" & "2401" & "12345678000190" & "65" & "001" & "000000057" & "1" & "00000123", chave.Substring(0, 43))
        Assert.Equal("00000123", cNF)
        Assert.Equal(DV(chave.Substring(0, 43)), CInt(cDV))
        Assert.Equal(cDV.ToString, chave.Substring(43))
    End Sub

    <Fact>
    Public Sub Calcula_DV_segue_o_modulo_11()
        Assert.Equal(6, mdlGeral.Calcula_DV("123"))
        ' Remainder 1 or 0 gives digit 0.
        Dim chaves = {"41240112345678000190650010000000571000000579", "35200714200166000187550010000000071000000000", "11111111111111111111111111111111111111111111"}
        For Each c In chaves
            Assert.Equal(DV(c.Substring(0, 43)), mdlGeral.Calcula_DV(c.Substring(0, 43)))
        Next
        ' A non-digit gives 0 instead of an error.
        Assert.Equal(0, mdlGeral.Calcula_DV("12A"))
    End Sub

    Private Shared Function XmlNFCe(tpEmis As Integer) As String
        Return "<NFe xmlns=""http://www.portalfiscal.inf.br/nfe""><infNFe Id=""NFe41240112345678000190650010000000571000000579"" versao=""4.00"">" &
               "<ide><dhEmi>2024-01-15T10:30:00-03:00</dhEmi><tpAmb>2</tpAmb><tpEmis>" & tpEmis & "</tpEmis></ide>" &
               "<emit><enderEmit><UF>PR</UF></enderEmit></emit><total><ICMSTot><vICMS>0.00</vICMS><vNF>50.00</vNF></ICMSTot></total></infNFe>" &
               "<Signature><SignedInfo><Reference><DigestValue>abc=</DigestValue></Reference></SignedInfo></Signature></NFe>"
    End Function

    Private Shared Function HashSha1(texto As String) As String
        Using s = SHA1.Create()
            Return BitConverter.ToString(s.ComputeHash(Encoding.UTF8.GetBytes(texto))).Replace("-", "")
        End Using
    End Function

    <Fact>
    Public Sub GerarEndQRCode_online_leva_chave_ambiente_token_e_hash()
        Dim url = mdlGeral.GerarEndQRCode(XmlNFCe(1), "", "4.00", "CSC123", "000001", "http://127.0.0.1/qrcode?")
        Dim p = "41240112345678000190650010000000571000000579|2|2|1"
        Assert.Equal("http://127.0.0.1/qrcode?p=" & p & "|" & HashSha1(p & "CSC123"), url)
    End Sub

    <Fact>
    Public Sub GerarEndQRCode_contingencia_leva_dia_valor_e_digest_em_hex()
        Dim url = mdlGeral.GerarEndQRCode(XmlNFCe(9), "", "4.00", "CSC123", "1", "http://127.0.0.1/qrcode?")
        Dim p = "41240112345678000190650010000000571000000579|2|2|15|50.00|" & mdlGeral.StringToHex("abc=") & "|1"
        Assert.Equal("http://127.0.0.1/qrcode?p=" & p & "|" & HashSha1(p & "CSC123"), url)
        Assert.Equal("6162633d", mdlGeral.StringToHex("abc="))
    End Sub

End Class
