' Signs a PAF-ECF XML message with the company's digital certificate, checks it against a local
' XSD schema and returns the signed XML, or an empty string with the reason placed in the ByRef
' error text. The schema path is built from the shared module path that DefinirAppPath sets, so
' that call must come first.
Imports System.Drawing
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.Xml.Serialization
Imports VelleTo.NFeLib.Funcoes
Imports VelleTo.NFeLib.Transmissao
Imports VelleTo.NFeLib
Imports VelleTo.NFeLib.NFCe
Imports LinearEstruturaXML.NFE.BaseNF.NFeLayout
Imports System.Net.Sockets
Imports CIDPrinter
Imports System.Web.Services.Protocols
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Security.Authentication
Imports System.Security.Policy
Imports LinearEstruturaXML.NFE.BaseNF.Servicos
Imports System.Net.Mime.MediaTypeNames
Imports CydeRo.Entities
Imports System.Data.Common

Partial Public Class clsNFCe


#Region "PROPRIEDADES PÚBLICAS"


#End Region

End Class


'subs to be used for PAFECF;

Public Class clsPAFECF
#Region "funções a serem usadas pelo PAFECF"

    Function AssinarValidar(strXml As String, ByRef GetErros As String, clsEmp As Object, iTipoArq As Integer, Optional ByVal TagAssinar As String = "Mensagem") As String

        Dim bErro As Boolean = False
        Dim ElementoRefURI As XmlElement = Nothing
        Dim xmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Dim strArqNameSchema As String

        ' Type 1 uses the Z-reduction schema and type 2 uses the stock schema. Any other value
        ' leaves the name unassigned.
        Select Case iTipoArq
            Case 1 'REDUÇÃO Z
                strArqNameSchema = "ReducaoZ.xsd"
            Case 2 'ESTOQUE
                strArqNameSchema = "Estoque.xsd"
        End Select

        ' An unassigned string compares equal to "" in VB, so iTipoArq 3, for example, falls back
        ' to "ReducaoZ.XSD".
        If strArqNameSchema = "" Then strArqNameSchema = "ReducaoZ.XSD"

        Try

            Dim x509 As X509Certificate2 = New X509Certificate2

            ' clsEmp is late-bound, so a missing cert_tipo or cert_serial member raises an error
            ' only at run time, and the Catch below handles it. Type 1 looks the certificate up by
            ' serial, and any other type loads it through CertificadoBanco.
            If clsEmp.cert_tipo = 1 Then
                x509 = CertificadoDigital.BuscaCertificado(clsEmp.cert_serial)
            Else
                x509 = CertificadoDigital.CertificadoBanco(clsEmp, AppPath, False)
            End If

            xmlDoc.LoadXml(strXml)

            ' Signs the element named by TagAssinar, which defaults to "Mensagem".
            Dim xmlAssinado As XmlDocument = New CertificadoDigital().Assinar(xmlDoc, TagAssinar, x509, ElementoRefURI, True)

            Dim strValidacao As String = ""

            strValidacao = ValidaXML.Validar(xmlAssinado, AppPath & "\SchemaPAFECF\" & strArqNameSchema, True)

            ' A non-empty validation result counts as failure. The caller receives "" and the
            ' prefixed schema messages.
            If Not String.IsNullOrEmpty(strValidacao) Then

                GetErros = "ERROS NA VALIDAÇÃO DO SCHEMA XML. VERIFIQUE A MENSAGEM ABAIXO: " & strValidacao
                bErro = True
                Return ""

            Else
                bErro = False
                If bErro = False Then

                    Return xmlAssinado.InnerXml

                Else
                    Return ""
                End If
            End If

        Catch ex As Exception
            ' Certificate, parse and signing failures end here. They are logged and return "", and
            ' GetErros carries the exception message.
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
            GetErros = ex.Message
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Writes shared module fields, so the new paths and cash-register id apply to every later call
    ''' in the process.
    ''' </summary>
    Sub DefinirAppPath(strPath As String, strPathTrans As String, strCX As String)
        mdlGeral.AppPath = strPath
        mdlGeral.AppPathTrans = strPathTrans
        mdlGeral.CaixaImpressora = strCX
    End Sub

    Function EnvioXMLPAF(strXML As String, strXMLret As String) As Object

        Return True

    End Function
#End Region
End Class
