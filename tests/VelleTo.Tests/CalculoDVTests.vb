Public Class CalculoDVTests

    <Theory>
    <InlineData("001905009", "5")>
    <InlineData("123", "0")>
    <InlineData("999999999999", "2")>
    Public Sub CalculoDV10_soma_todos_os_digitos_com_peso_2_a_partir_do_ultimo(numero As String, digito As String)
        Assert.Equal(digito, VelleTo.NFeLib.Funcoes.Extension.CalculoDV10(numero))
    End Sub

End Class
