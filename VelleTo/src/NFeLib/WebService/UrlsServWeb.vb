Imports System.Text
Imports VelleTo.NFeLib.AcessoDados

Namespace NFeLib.WebService
    ''' <summary>
    ''' Address of each Sefaz service for an environment and model, read from the NF-e
    ''' configuration base (SefazWSUrls joined to the state's authorizer in SefazUFs; tipoEmissao
    ''' "1" takes the normal authorizer, any other the contingency one).
    ''' </summary>
    Public Class UrlsServWeb

        Private ReadOnly _tpAmb As String
        Private ReadOnly _modNF As String

        Public Sub New(tpAmb As String, modNF As String)
            _tpAmb = tpAmb
            _modNF = modNF
        End Sub

        ''' <summary>
        ''' Nothing when the base has no row for the state and service.
        ''' </summary>
        Public Function UrlServico(uf As String, tipoEmissao As String, servico As String) As ConfigWsUrls
            Dim sql As New StringBuilder
            sql.Append("Select W.Servico, W.Versao, W.Url, W.SefazAut, W.TpAmb, W.ModNF, U.CodUF, U.UF, ")
            sql.Append("(Select C.IWebService From ConfigGeral C Limit 1) As IWebService ")
            sql.Append("From SefazWSUrls W Inner Join SefazUFs U ")
            sql.Append("On W.SefazAut = Case When @tipoEmissao = '1' Then U.SefazAut Else U.SefazCont End ")
            sql.Append("Where U.UF = @UF And W.ModNF = @modNF And W.TpAmb = @tpAmb And W.Servico = @servico COLLATE NOCASE")
            Dim cmd = DAL.ObjectCommand(sql.ToString)
            cmd.Parameters.Add(DAL.ObjectParameter("@tipoEmissao", tipoEmissao))
            cmd.Parameters.Add(DAL.ObjectParameter("@UF", uf))
            cmd.Parameters.Add(DAL.ObjectParameter("@modNF", _modNF))
            cmd.Parameters.Add(DAL.ObjectParameter("@tpAmb", _tpAmb))
            cmd.Parameters.Add(DAL.ObjectParameter("@servico", servico))
            Using dr = DAL.GetDataReader(cmd)
                If Not dr.Read() Then Return Nothing
                Return New ConfigWsUrls With {
                    .Servico = dr("Servico").ToString,
                    .Versao = dr("Versao").ToString,
                    .Url = dr("Url").ToString,
                    .SefazAut = dr("SefazAut").ToString,
                    .TpAmb = dr("TpAmb").ToString,
                    .ModeloDoc = dr("ModNF").ToString,
                    .CodUF = dr("CodUF").ToString,
                    .Uf = dr("UF").ToString,
                    .IWebService = dr("IWebService").ToString
                }
            End Using
        End Function
    End Class
End Namespace
