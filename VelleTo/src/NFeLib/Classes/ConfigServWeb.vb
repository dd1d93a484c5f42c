' Resolves the web service entry for a state, document model and service by joining the service
' URL table with the state table and, in ConfigServico, with the general configuration. Inheriting
' SefazWSUrls lets one object carry the URL row fields plus the state code, the state and the
' general web service and timeout settings. DataCommand's column-to-property mapping fills all of
' them.
#Region "Imports"

Imports System.Text
Imports System.Data.SQLite
Imports VelleTo.NFeLib.AcessoDados

#End Region

Namespace NFeLib.Classes
''' <summary>
''' Retorna just as informacoes para 
''' Se comunicar com os Servicos Web Service
''' </summary>
Public Class ConfigServWeb
    Inherits SefazWSUrls


#Region "Constructor"

    Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Properties"

    Public Property CodUF As String
    Public Property UF As String
    Public Property IWebService As String
    Public Property TimeoutWS As Int32

#End Region

#Region "Methods"


    ''' <summary>
    ''' Busca o registro de acordo com o servico desejado 
    ''' </summary>
    ''' <param name="UF"></param>
    ''' <param name="modNF"></param>
    ''' <param name="servico"></param>
    ''' <returns></returns>
    Public Shared Function ConfigServico(UF As String, modNF As String, servico As Funcoes.TipoServico) As ConfigServWeb
        Dim sql As New StringBuilder
        Dim ConfigServ As ConfigServWeb = Nothing
        Try
            sql.Append("Select ")
            sql.Append("W.Id,W.Servico,W.Versao,")
            sql.Append("W.Url,W.SefazAut,W.TpAmb,")
            sql.Append("W.ModNF,U.CodUF,")
            sql.Append("U.UF,W.TagResultSoap, ")
            sql.Append("W.NomeClasse,W.NomeMetodo,W.SoapAction, ")
            sql.Append("C.IWebService,C.TimeoutWS ")
            sql.Append("From SefazWSUrls W ")
            sql.Append("Inner Join ConfigGeral C ")
            ' The environment type comes from the general configuration, so only URLs for the
            ' configured environment match.
            sql.Append("On W.TpAmb = C.TPAmb ")
            sql.Append("Inner Join SefazUFs U ")
            sql.Append("On W.SefazAut =  ")
            ' When TipoEmissao is '1' the state's SefazAut code is used; any other value switches
            ' to its SefazCont code.
            sql.Append("case  ")
            sql.Append("    when C.TipoEmissao = '1' Then U.SefazAut  ")
            sql.Append("    else U.SefazCont ")
            sql.Append("End  ")
            sql.Append("where U.UF = @UF ")
            sql.Append("And W.ModNF = @modNF ")
            ' COLLATE NOCASE covers only the service comparison, so the enum member name from
            ' ToString matches regardless of letter case.
            sql.Append("And W.Servico = @servico COLLATE NOCASE")

            Dim cmd = New SQLiteCommand()
            cmd.CommandText = sql.ToString
            Dim param = New SQLiteParameter("@UF", UF)
            cmd.Parameters.Add(param)
            param = New SQLiteParameter("@modNF", modNF)
            cmd.Parameters.Add(param)
            param = New SQLiteParameter("@servico", servico.ToString)
            cmd.Parameters.Add(param)
            ConfigServ = DataCommand.Find(Of ConfigServWeb)(cmd)
        Catch ex As Exception
            ' Any failure is logged with the message, stack trace and SQL text, and the method
            ' then returns Nothing instead of throwing.
            CriarLog(ex.Message + vbNewLine + ex.StackTrace + vbNewLine + sql.ToString, "ConfigServWeb", "ConfigServico", False, True, False)
        End Try
        Return ConfigServ
    End Function
    ''' <summary>
    ''' Busca a lista de servicos disponiveis para uma UF
    ''' </summary>
    ''' <param name="UF"></param>
    ''' <param name="tpAmb"></param>
    ''' <param name="modNF"></param>
    ''' <returns></returns>
    Public Shared Function ListaConfigServico(UF As String, tpAmb As String, modNF As String) As List(Of ConfigServWeb)
        Dim sql As New StringBuilder
        sql.Append("Select ")
        sql.Append("W.Id,W.Servico,W.Versao,")
        sql.Append("W.ModNF,U.CodUF,W.TagResultSoap, ")
        sql.Append("W.NomeClasse,W.NomeMetodo,W.SoapAction ")
        sql.Append("From SefazWSUrls W ")
        sql.Append("Inner Join SefazUFs U ")
        ' Unlike ConfigServico, this joins on SefazAut only and takes the environment as an
        ' argument. There is no ConfigGeral join, so IWebService, TimeoutWS and UF stay at their
        ' defaults.
        sql.Append("On W.SefazAut = U.SefazAut ")
        sql.Append("where U.UF = @UF ")
        sql.Append("And W.TpAmb = @tpAmb ")
        sql.Append("And W.ModNF = @modNF ")
        Dim cmd = DAL.ObjectCommand(sql.ToString)
        cmd.Parameters.Add(DAL.ObjectParameter("@UF", UF))
        cmd.Parameters.Add(DAL.ObjectParameter("@tpAmb", tpAmb))
        cmd.Parameters.Add(DAL.ObjectParameter("@modNF", modNF))
        ' Errors are not caught here and reach the caller.
        Return DataCommand.ListT(Of ConfigServWeb)(cmd)
    End Function

#End Region
End Class
End Namespace
