' Maps the web service URL table, where each row ties a service, version, environment, document
' model and authorizer to its endpoint and SOAP details. It offers a pattern search and a delete
' by Id, and ConfigServWeb inherits its properties.
#Region "Imports"

Imports System.Text
Imports VelleTo.NFeLib.AcessoDados

#End Region

Namespace NFeLib.Classes
Public Class SefazWSUrls
    Inherits DataCommand
#Region "Properties"

    <Field(IsPrimaryKey:=True)>
    Public Property Id As Long
    Public Property Servico As String
    Public Property Versao As String
    Public Property Url As String
    Public Property SefazAut As String
    Public Property TpAmb As String
    Public Property ModNF As String
    Public Property NomeClasse As String
    Public Property NomeMetodo As String
    Public Property TagResultSoap As String
    Public Property SoapAction As String

#End Region

#Region "Methods Publics"

    ''' <summary>
    ''' LIsta de sefazWSUrls
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function ListaWSUrls(sefazAut As String,
         nomeServico As String) As List(Of SefazWSUrls)
        Dim sql As New StringBuilder
        sql.Append("Select ")
        sql.Append("Servico,ModNF,TpAmb, ")
        sql.Append("Versao,SefazAut,Id, ")
        sql.Append("NomeClasse,NomeMetodo,Url, ")
        sql.Append("TagResultSoap,SoapAction ")
        sql.Append("From SefazWSUrls ")
        ' Both filters use LIKE, so callers can pass patterns. For example, '%' for each argument
        ' returns every row, and SQLite's LIKE ignores ASCII letter case.
        sql.Append("Where SefazAut like @sefazAut ")
        sql.Append("And Servico like @nomeServico ")

        Dim cmd = DAL.ObjectCommand(sql.ToString)
        cmd.Parameters.Add(DAL.ObjectParameter("@sefazAut", sefazAut))
        cmd.Parameters.Add(DAL.ObjectParameter("@nomeServico", nomeServico))
        ' ListT disposes the command after reading it.
        Return ListT(Of SefazWSUrls)(cmd)
    End Function
    ''' <summary>
    ''' Deleta um Servico
    ''' </summary>
    ''' <param name="id"></param>
    Public Shared Sub Delete(id As Int64)
        Dim sql As New StringBuilder
        sql.Append("Delete From SefazWSUrls ")
        sql.Append("Where Id = @id ")
        Dim cmd = DAL.ObjectCommand(sql.ToString)
        cmd.Parameters.Add(DAL.ObjectParameter("@id", id))
        ' Deletes by Id with a parameterized statement rather than the CommandSql path.
        DAL.ExecuteNonQuery(cmd)
    End Sub

#End Region

End Class
End Namespace
