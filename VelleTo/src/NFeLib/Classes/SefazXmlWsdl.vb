' Maps the table that stores a Wsdl value per class and method name, with queries to fetch one
' entry, list all entries and delete one by Id. Servico is the lookup path, returning the first
' matching row through DataCommand.Find.
#Region "Imports"

Imports System.Text
Imports VelleTo.NFeLib.AcessoDados

#End Region

Namespace NFeLib.Classes
Public Class SefazXmlWsdl
    Inherits DataCommand

#Region "Properties"

    <Field(IsPrimaryKey:=True)>
    Public Property Id As Long
    Public Property NomeClasse As String
    Public Property Wsdl As String
    Public Property NomeMetodo As String

#End Region

#Region "Methods Pubics"

    ''' <summary>
    ''' Busca o Servico Desejado
    ''' </summary>
    ''' <param name="nomeClasse">Nome do servico</param>
    ''' <returns>SefazXmlWsdl</returns>
    Public Shared Function Servico(nomeClasse As String, nomeMetodo As String) As SefazXmlWsdl
        Dim sql As New StringBuilder
        sql.Append("Select Id, ")
        sql.Append("NomeClasse,Wsdl,NomeMetodo ")
        sql.Append("From SefazXmlWsdl W ")
        sql.Append("where NomeClasse = @nomeclasse ")
        ' COLLATE NOCASE is attached only to the method comparison, making that one
        ' case-insensitive.
        sql.Append("And NomeMetodo = @nomeMetodo COLLATE NOCASE")
        Dim cmd = DAL.ObjectCommand(sql.ToString)
        cmd.Parameters.Add(DAL.ObjectParameter("@nomeclasse", nomeClasse))
        cmd.Parameters.Add(DAL.ObjectParameter("@nomeMetodo", nomeMetodo))
        ' Returns Nothing when no row matches; with several matches only the first row read is
        ' kept.
        Return Find(Of SefazXmlWsdl)(cmd)
    End Function
    ''' <summary>
    ''' Lista dos servicos Disponiveis
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function ListaServico() As List(Of SefazXmlWsdl)
        Dim sql As New StringBuilder
        sql.Append("Select Id, ")
        sql.Append("NomeClasse,Wsdl,NomeMetodo ")
        sql.Append("From SefazXmlWsdl W ")
        ' No filter is applied, so every row is returned, mapped by column name.
        Return ListT(Of SefazXmlWsdl)(DAL.ObjectCommand(sql.ToString))
    End Function
    ''' <summary>
    ''' Deletar um Servico
    ''' </summary>
    ''' <param name="id"></param>
    Public Shared Sub Delete(id As Int64)
        Dim sql As New StringBuilder
        sql.Append("Delete From SefazXmlWsdl ")
        sql.Append("Where Id = @id ")
        Dim cmd = DAL.ObjectCommand(sql.ToString)
        cmd.Parameters.Add(DAL.ObjectParameter("@id", id))
        ' Deletes by Id with a parameterized statement rather than the CommandSql path.
        DAL.ExecuteNonQuery(cmd)
    End Sub

#End Region

End Class
End Namespace
