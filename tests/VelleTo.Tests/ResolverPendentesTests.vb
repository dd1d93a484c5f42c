Imports System.IO
Imports VelleTo
Imports LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe

Public Class ResolverPendentesTests

    Private Const Chave As String = "41240112345678000190650010000000571123456785"
    Private Const ChaveContingencia As String = "4124011234567800019065001000000057912345678"

    ''' <summary>The service object the monitor hands in: the key of the file is answered with 613
    ''' naming the contingency key, any other key with 526; it keeps the keys asked for.</summary>
    Public Class SefazConsulta
        Public Chaves As New List(Of String)
        Public Function wsConsultaChave(emp As Object, ByRef retorno As Object, uf As String, chave As String, ByRef retXml As String, modelo As String, layout As String) As Boolean
            Chaves.Add(chave)
            If chave = ResolverPendentesTests.Chave Then
                retorno = New retConsSitNFe With {.cStat = 613, .xMotivo = "Rejeicao: Chave de Acesso difere da existente em BD".PadRight(90) & ChaveContingencia & "0"}
            Else
                retorno = New retConsSitNFe With {.cStat = 526, .xMotivo = "Rejeicao: Ano-Mes da Chave de Acesso com atraso superior a 6 meses"}
            End If
            Return True
        End Function
    End Class

    <Fact>
    Public Sub ResolverPendentes_consulta_de_novo_a_chave_corrigida_pelo_613()
        Using pasta As New PastaPDV()
            Dim pendentes = Path.Combine(pasta.Caminho, "nfce", "pendentes")
            Directory.CreateDirectory(pendentes)
            File.WriteAllText(Path.Combine(pendentes, "NFe" & Chave & "-Pendente.xml.001"), AutorizacaoTests.XmlNFCe)
            Dim sefaz As New SefazConsulta

            Assert.True(New clsNFCe(sefaz).ResolverPendentes(pendentes, New AutorizacaoTests.Empresa, "1", 1))

            Assert.Equal(2, sefaz.Chaves.Count)
            Assert.StartsWith(ChaveContingencia, sefaz.Chaves(1))
            Assert.Empty(Directory.GetFiles(pendentes))
        End Using
    End Sub

End Class
