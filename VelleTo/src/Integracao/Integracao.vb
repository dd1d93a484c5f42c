' Defines the integration-log record and the call that sends it to a configured host. Callers fill
' an Integracao_Logs field by field and then send the whole object with Gravar_Log, which parses
' the host's reply into retIntegracao.
Imports System.Runtime.Serialization
Imports Newtonsoft.Json

Namespace Integracao
''' <summary>
''' Reply shape filled by field name from the log endpoint's JSON.
''' </summary>
Public Class retIntegracao
    Public id_transaction As Long
    Public mensagem As String
    Public status_code As String
End Class

<DataContract>
Public Class Integracao_Logs
    ''' <summary>
    ''' Every field is a string, so callers format values before assigning them, for example the
    ''' date as yyyy-MM-dd.
    ''' </summary>
    <DataMember> Public id As String
    <DataMember> Public nome_integracao As String
    <DataMember> Public data As String
    <DataMember> Public hora As String
    <DataMember> Public filial As String
    <DataMember> Public origem As String
    <DataMember> Public id_origem As String
    <DataMember> Public url As String
    <DataMember> Public retorno As String
    <DataMember> Public payload As String
    <DataMember> Public status As String

    ''' <summary>
    ''' If the cydero/hostaddress INI entry is blank, it returns False without any request.
    ''' Otherwise it PUTs this object to host + "/api/Integracao".
    ''' </summary>
    Public Function Gravar_Log(Optional ByRef objRetorno As Object = Nothing) As Object
        Dim dicParametros As New Dictionary(Of String, String)
        Dim strRetorno As String = ""
        Dim strHost As String = LeINI("cydero", "hostaddress", "", "")

        If strHost.Trim = "" Then
            Return False
        Else
            Dim strUrl As String = strHost & "/api/Integracao"
            Try
                dicParametros.Add("Method", "PUT")
                dicParametros.Add("token", "")
                dicParametros.Add("ContentType", "application/json")
                ' The object itself is the request body.
                Dim bRetorno As Boolean = Enviar_Requisicao(dicParametros, strRetorno, strUrl, Me)
                ' An empty reply parses to Nothing, while an unparsable reply throws and makes the
                ' method return False even after the request was sent.
                objRetorno = JsonConvert.DeserializeObject(Of retIntegracao)(strRetorno.ToString)
                Return bRetorno
            Catch ex As Exception
                CriarLog("Erro ao tentar gravar logs de integracao: " & ex.StackTrace, "Integracao_Logs", "Gravar_Log", False, False, False)
                Return False
            End Try
        End If
    End Function
End Class
End Namespace
