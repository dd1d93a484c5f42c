Imports VelleTo

Public Class PluginValoresTests

    <Fact>
    Public Sub gVgPt_invertido_troca_a_virgula_e_o_ponto()
        Assert.Equal("1.5", clsPlugin.gVgPt("1,5", True))
    End Sub

End Class
