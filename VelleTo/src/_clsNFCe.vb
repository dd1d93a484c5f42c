Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml

''' <summary>
''' Base of clsNFCe: the settings the host gives (paths, environment, transmission timeout) and
''' the XML helpers every NFC-e service uses.
''' </summary>
Public Class _clsNFCe

    Protected _TimeOutTransmissao As String = "0"

    ''' <summary>
    ''' Sefaz transmission timeout in seconds ("0" keeps the default of the web service layer).
    ''' </summary>
    Public Property TimeOutTransmissao As String
        Get
            Return _TimeOutTransmissao
        End Get
        Set(value As String)
            _TimeOutTransmissao = value
        End Set
    End Property

    ''' <summary>
    ''' Folders and till the host works with: AppPath (pdvlinx.ini, cfe.db3, certificates),
    ''' the transmission folder, the till number and, when given, CSC, token id and INI folder.
    ''' </summary>
    Public Sub DefinirAppPath(strPath As String, strPathTrans As String, strCX As String, Optional sCSC As String = "", Optional sIdToken As String = "", Optional sPathINI As String = "")
        AppPath = strPath
        AppPathTrans = strPathTrans
        CaixaImpressora = strCX
        AppPathCSC = sCSC
        AppPathIdToken = sIdToken
        If sPathINI <> "" Then AppPathINI = sPathINI
    End Sub

    ''' <summary>
    ''' Serializes a Sefaz structure into a document in the NF-e namespace (or strUrl's).
    ''' </summary>
    Public Function Serializar(objeto As Object, Optional strUrl As String = Nothing) As XmlDocument
        Return NFeLib.Funcoes.FuncoesNFe.Serializar(objeto, strUrl)
    End Function

    ''' <summary>
    ''' The structure as XML text, with its declaration.
    ''' </summary>
    Public Function objXmlToStrXml(objeto As Object) As String
        Dim doc = Serializar(objeto)
        If TypeOf doc.FirstChild Is XmlDeclaration Then Return doc.OuterXml
        Return "<?xml version=""1.0"" encoding=""utf-8""?>" & doc.OuterXml
    End Function

    ''' <summary>
    ''' hashCSRT of the technical-responsible group: Base64 of the SHA-1 of the CSRT followed by
    ''' the access key.
    ''' </summary>
    Public Function GerarHashCSRT(CSRT As String, chaveNFe As String) As String
        Using sha = SHA1.Create()
            Return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(CSRT & chaveNFe)))
        End Using
    End Function

End Class
