Imports Newtonsoft.Json

Namespace SM
    ''' <summary>
    ''' Body of the OAuth token request (api/v1/oauth/token).
    ''' </summary>
    Public Class SM_OAuth
        Public Property username As String
        Public Property password As String
        Public Property grant_type As String
        Public Property client_id As String
        Public Property client_secret As String
    End Class

    ''' <summary>
    ''' OAuth token reply; access_token goes in the token header of the order calls.
    ''' </summary>
    Public Class SM_retOAuth
        Public Property access_token As String
        Public Property token_type As String
        Public Property expires_in As Long
    End Class

    ''' <summary>
    ''' OAuth error reply.
    ''' </summary>
    Public Class SM_OAuth_Error
        <JsonProperty("error")>
        Public Property sm_error As String
        Public Property error_description As String
    End Class

    Public Class Endereco
        Public Property id As String
        Public Property cep As String
        Public Property logradouro As String
        Public Property numero As String
        Public Property complemento As String
        Public Property bairro As String
        Public Property cidade As String
        Public Property uf As String
        Public Property referencia As String
    End Class

    Public Class EnderecoEntrega
        Inherits Endereco
    End Class

    Public Class Parceiro
        Public Property id As String
        Public Property nome As String
    End Class

    Public Class Cupom
        Public Property codigo As String
        Public Property valor As String
    End Class

    Public Class Loja
        Public Property id As String
        Public Property nome As String
        Public Property cnpj As String
    End Class

    ''' <summary>
    ''' The type of each items entry of DadosPeidido; like DadosPgtos it declares no properties.
    ''' </summary>
    Public Class DadosItem
    End Class
End Namespace
