' Sends an NFC-e to the state authorization web service in asynchronous mode and assembles the
' authorized document, and keeps a registry-stored SHA-1 fingerprint of company, checkout and
' numbering-range data. wsAutAssincrono chooses and checks the certificate, posts the batch,
' waits, queries the receipt and wraps the NFe with its protNFe in an nfeProc element.
' GerarHash_ZenbeZo builds the fingerprint from two local databases and the disk serial.
' GravarHash_Reg_SO writes it under HKLM\Software\HashZenbeZo and GetHashs_ZenbeZo reads it back.
' ValidarHash_ZenbeZo compares a fresh value with the stored current and previous hashes.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Runtime.InteropServices.Marshal
Imports System.Xml
Imports System.IO
Imports VelleTo.Conversao
Imports System.Security.Cryptography.X509Certificates
Imports VelleTo.NFeLib.Utils
Imports LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao
Imports LinearEstruturaXML.NFE.BaseNF.Servicos.Retorno
Imports LinearEstruturaXML.NFE.BaseNF.Servicos.Cancelamento
Imports VelleTo.NFeLib.TXT
Imports VelleTo.NFeLib.Classes.TagsTXT
Imports VelleTo.NFeLib.Funcoes
Imports VelleTo.NFeLib
Imports LinearEstruturaXML.NFE.BaseNFs.Consulta
Imports System.Data

Partial Public Class clsNFCe
    Inherits _clsNFCe

#Region "Processos"

    ''' <summary>
    ''' Serviço de Autorização de NF (Envio Assincrono)
    ''' </summary>
    ''' <param name="strXml">XML da NFC-e a ser enviada</param>
    ''' <param name="strRetorno">Retorno Resumido do WebService de Autorização</param>
    ''' <param name="strUF">Sigla da UF associada</param>
    ''' <returns>True quando o lote foi processado e o protocolo foi montado</returns>
    Public Function wsAutAssincrono(ByRef strXml As String, ByRef strRetorno As retEnviNFe,
                                      ByVal strUF As String, Optional ByVal strModelo As String = "65",
                                      Optional ByVal clsEmp As Object = Nothing,
                                      Optional ByRef strRetXml As String = "", Optional ByRef strErros As String = "", Optional ByVal xmlTagLinear As String = "", Optional bGerarQrCodeXML As Boolean = False) As Boolean
        Try

            Dim strNomeCertificado As String
            Dim vCert As New X509Certificate2
            ' clsEmp is late-bound under Option Strict Off. cert_tipo 1 looks the certificate up
            ' by the serial stored on the company, and any other value loads it through
            ' CertificadoBanco.
            If clsEmp.cert_tipo = 1 Then
                strNomeCertificado = clsEmp.cert_serial
                vCert = NFeLib.Funcoes.CertificadoDigital.BuscaCertificado(strNomeCertificado)
                clsEmp.cert_serial = strNomeCertificado
            Else
                vCert = NFeLib.Funcoes.CertificadoDigital.CertificadoBanco(clsEmp, AppPath, False)
            End If


            Dim DataExp As Object = Nothing

            ' Both failure paths below set strRetorno before returning False, so the caller gets a
            ' status code even though nothing was sent.
            If vCert Is Nothing Then
                strRetorno.cStat = "9007"
                strRetorno.xMotivo = "Certificado Digital - Inválido ou não inserido"
                CriarArquivoLog("Existe um problema com o certificado digital. Ele é inválido ou não foi possível se conectar ao arquivo.", "", "", False, False, False)
                strErros = ""
                Return False
            End If

            ' The pfx path is AppPath plus "\file", then the first eight characters of clsEmp.cnpj
            ' (Mid is 1-based), then ".pfx".
            DataExp = NFeLib.Funcoes.CertificadoDigital.ValidadeCert(clsEmp, AppPath & "\file" & Mid(clsEmp.cnpj, 1, 8) & ".pfx")
            ' The expiry comparison runs only when ValidadeCert returns something IsDate accepts.
            ' An empty or non-date result skips the check and sending continues.
            If Not String.IsNullOrEmpty(DataExp) And IsDate(DataExp) Then
                If CDate(DataExp) < Date.Now Then
                    strRetorno.cStat = "9008"
                    strRetorno.xMotivo = "Certificado Digital - Expirado, data: " & DataExp
                    strErros = strRetorno.xMotivo
                    CriarArquivoLog("Certificado Digital expirado, data: " & DataExp, "clsNFCe", "wsAutAssincrono", False, False, False)
                    Return False
                End If
            End If


            Dim objRetEnvio As New retEnviNFe
            Dim objRetRecibo As New retConsReciNFe

            Dim stmRetorno As New MemoryStream()
            Dim docProcNFe As New XmlDocument
            Dim docProtocolo As New XmlDocument
            Dim ConfigNFeServ As VelleTo.NFeLib.Classes.ConfigServWeb

            '//CSC
            NFCe_CSC = clsEmp.CSC

            '//token
            NFCe_ID_Token = clsEmp.idToken

            '//UF
            NFCe_UF = clsEmp.uf


            ' Service settings are resolved from UF and model for the authorization step. They are
            ' resolved again later for the receipt-query step, because the two steps use different
            ' endpoints.
            ConfigNFeServ = NFeLib.Classes.ConfigServWeb.ConfigServico(strUF, strModelo, TipoServico.NFeAutorizacao)
            Dim doc As New XmlDocument()
            doc.LoadXml(strXml)
            ' Setting xmlns as an attribute does not move the already-parsed elements into that
            ' namespace. Saving and reloading from the file makes every element carry it before
            ' the document is handed to NFeAutorizacao.
            doc("NFe").SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe")
            doc.Save(AppPath & "\xmlcorrigido.xml")
            doc = Nothing
            doc = New XmlDocument
            doc.Load(AppPath & "\xmlcorrigido.xml")
            Dim AutorizacaoAssincro As New NFeLib.Processos.NFeAutorizacao(doc, ProcEnvNFe.Assincrono, 1)

            AutorizacaoAssincro.CertDigital = vCert
            AutorizacaoAssincro.ConfigServico = ConfigNFeServ
            AutorizacaoAssincro.ConfigServicoWs = ConfigNFeServ
            GeraLog("VelleTo", "wsAutAssincrono: " & vCert.ToString, "clsNFCe", "wsAutAssincrono", False, True, False, False)
            If AutorizacaoAssincro.EnviarSefaz2(bGerarQrCodeXML, ConfigNFeServ, "", False, "", "") Then
                objRetEnvio = AutorizacaoAssincro.RetornoSefaz
                GeraLog("VelleTo", "Enviou dados para o Sefaz ASS: " & objRetEnvio.cStat & " / " & objRetEnvio.xMotivo, "clsNFCe", "wsAutAssincrono", False, True, False, False)

                ' The send response is copied to the caller before its status is checked, so a
                ' rejected batch still reports its cStat and xMotivo.
                strRetorno = objRetEnvio

                If ValidacStatAut(objRetEnvio.cStat) Then

                    ' The method waits four seconds between posting the batch and querying its
                    ' receipt, which gives the batch time to be processed.
                    Threading.Thread.Sleep(4000)

                    ConfigNFeServ = NFeLib.Classes.ConfigServWeb.ConfigServico(strUF, strModelo, TipoServico.NFeRetAutorizacao)
                    ' The receipt query is keyed by nRec, the receipt number returned in the send
                    ' response.
                    Dim RetornoAssincro As New NFeLib.Processos.NFeRetAutorizacao(objRetEnvio.infRec.nRec)
                    RetornoAssincro.CertDigital = vCert
                    RetornoAssincro.ConfigServico = ConfigNFeServ
                    GeraLog("VelleTo", "wsAutAssincrono: " & vCert.ToString, "clsNFCe", "wsAutAssincrono", False, True, False, False)
                    If RetornoAssincro.EnviarSefaz Then

                        objRetRecibo = RetornoAssincro.RetornoSefaz

                        ' The result document is nfeProc in the portal namespace, with versao
                        ' fixed at "2.00". It holds the signed NFe, then the protNFe from the
                        ' receipt query, then an optional extra element.
                        Dim rootProcNFe = docProcNFe.CreateElement("nfeProc", "http://www.portalfiscal.inf.br/nfe")
                        docProcNFe.AppendChild(rootProcNFe)
                        Dim node As XmlNode

                        rootProcNFe.SetAttribute("versao", "2.00")

                        node = docProcNFe.ImportNode(doc.DocumentElement, True)
                        docProcNFe.DocumentElement.AppendChild(node)

                        docProtocolo = NFeLib.Funcoes.FuncoesNFe.Serializar(objRetRecibo.protNFe, Nothing)
                        ' The Id uses nProt from the receipt query, whose protNFe this is.
                        docProtocolo("protNFe")("infProt").SetAttribute("Id", "NFe" & objRetRecibo.protNFe.infProt.nProt)


                        node = docProcNFe.ImportNode(docProtocolo.DocumentElement, True)
                        docProcNFe.DocumentElement.AppendChild(node)

                        ' When xmlTagLinear is not blank, it must be a well-formed XML fragment
                        ' with one root element. That root is appended after protNFe, and a parse
                        ' error is caught below and returns False.
                        If Trim(xmlTagLinear) <> "" Then
                            docProtocolo.LoadXml(xmlTagLinear)
                            node = docProcNFe.ImportNode(docProtocolo.DocumentElement, True)
                            docProcNFe.DocumentElement.AppendChild(node)
                        End If

                        strRetXml = docProcNFe.InnerXml
                        ' Serializing protNFe on its own leaves an empty xmlns="" after its versao
                        ' attribute. Removing it lets protNFe inherit the nfeProc namespace. The
                        ' match depends on versao being exactly ConfigNFeServ.Versao.
                        strRetXml = Replace(strRetXml, "protNFe versao=""" & ConfigNFeServ.Versao & """ xmlns=""""", "protNFe versao=""" & ConfigNFeServ.Versao & """")

                        Return True
                    Else
                        ' When the receipt query fails, strRetXml receives the query's own protNFe
                        ' serialized, and no nfeProc is built.
                        docProtocolo = NFeLib.Funcoes.FuncoesNFe.Serializar(RetornoAssincro.RetornoSefaz.protNFe, Nothing)
                        strRetXml = docProtocolo.InnerXml
                        Return False
                    End If
                Else
                    ' In this branch the batch was sent but its cStat is not in the accepted set.
                    ' The protNFe from the send response is returned as XML.
                    objRetEnvio = AutorizacaoAssincro.RetornoSefaz

                    docProtocolo = NFeLib.Funcoes.FuncoesNFe.Serializar(objRetEnvio.protNFe, Nothing)
                    strRetXml = docProtocolo.InnerXml
                    Return False
                End If
            Else
                ' When the send itself fails, only strErros is filled. Control leaves the If
                ' without a Return, so the function yields its default value, False.
                strErros = AutorizacaoAssincro.GetErros
            End If

        Catch ex As Exception
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
            Return False
        End Try
    End Function

    Public Function RetornaSHA1(ByVal StrToHash As String) As String
        Return mdlGeral.getSHA1Hash(StrToHash)
    End Function

    ''' <summary>
    ''' The input is a pipe-joined string, which is returned through StrDados. It holds
    ''' cnpj|csc|idtoken| for each empresa row, then nCaixa| and the disk serial|. Then, for each
    ''' active range of this checkout, it holds serie|num_nf|inicial|final, with no pipe after
    ''' final. One company and one range give cnpj|csc|tok|3|serial|serie|num|ini|fim for checkout
    ''' 3.
    ''' </summary>
    Public Function GerarHash_ZenbeZo(ByVal nCaixa As Integer, ByRef StrDados As String) As String
        Try
            Dim DAL As New ClsDAL

            StrDados = ""

            ' Every row of empresa is included, in the order the query returns them, so any change
            ' to those columns changes the hash.
            Dim strConsulta As String = "Select cnpj, csc, idtoken from empresa"
            Dim objDT As DataTable = DAL.ExecutaQueryDT(strConsulta, "plu.db3")
            For Each objRow As DataRow In objDT.Rows
                StrDados += objRow("cnpj") & "|"
                StrDados += objRow("csc") & "|"
                StrDados += objRow("idtoken") & "|"
            Next

            StrDados += nCaixa & "|"
            Dim strHDD As String = mdlGeral.GetSerialHDD
            StrDados += strHDD & "|"


            ' A left join keeps active ranges that have no ctrl_num row yet.
            Dim strConsultaFaixa As String = "select cf.caixa, cf.serie, cf.inicial, cf.final, cn.num_nf from ctrl_faixa cf left outer join ctrl_num cn on cn.serie = cf.serie and cn.caixa = cf.caixa where cf.status=1 and cf.caixa = " & Val(nCaixa)
            Dim objDTFaixa As DataTable = DAL.ExecutaQueryDT(strConsultaFaixa, "cfe.db3")
            For Each objRow As DataRow In objDTFaixa.Rows
                StrDados += objRow("serie") & "|"
                StrDados += objRow("num_nf") & "|"
                StrDados += objRow("inicial") & "|"

                StrDados += objRow("final").ToString
            Next

            Return RetornaSHA1(StrDados)

        Catch ex As Exception
            ' Any error returns an empty hash, and StrDados keeps whatever had been appended up to
            ' that point.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The method returns True when the fresh hash equals the stored hash (index 0) or the previous
    ''' hash (index 1). On a match it sets objRetorno to Nothing. If neither matches and stored data
    ''' exists, it returns False and objRetorno holds the CompareData result.
    ''' </summary>
    Public Function ValidarHash_ZenbeZo(ByVal nCaixa As Integer, ByRef objRetorno As Object) As Boolean
        Try
            Dim bValidado As Boolean = False
            Dim HashAtual As String = ""
            mdlGeral.CriarArquivoLog("Iniciar Validação do Hash ZenbeZo", "", "", False, False, False)
            Dim lstHash As List(Of String) = GetHashs_ZenbeZo()


            Dim strHash As String = GerarHash_ZenbeZo(nCaixa, HashAtual)
            ' The raw data is Base64-encoded the same way GravarHash_Reg_SO stores strDados, so
            ' CompareData compares values in the same encoding.
            HashAtual = mdlGeral.Base64Encode(HashAtual)

            mdlGeral.CriarArquivoLog("Hash Atual: " & strHash, "", "", False, False, False)

            ' If GetHashs_ZenbeZo returned Nothing, indexing throws here and the Catch returns
            ' False.
            mdlGeral.CriarArquivoLog("Hash index 0: " & lstHash(0), "", "", False, False, False)
            mdlGeral.CriarArquivoLog("Hash index 1: " & lstHash(1), "", "", False, False, False)


            If strHash = lstHash(0) Then
                bValidado = True
                objRetorno = Nothing

                ' A match with no stored strDados writes the key, which rotates the hashes and
                ' stores the data for later comparisons.
                If Trim(lstHash(2)) = "" Then

                    GravarHash_Reg_SO(nCaixa)
                End If
            ElseIf strHash = lstHash(1) Then
                bValidado = True
                objRetorno = Nothing
                If Trim(lstHash(2)) = "" Then
                    GravarHash_Reg_SO(nCaixa)
                End If
            ElseIf Trim(lstHash(2)) <> "" Then
                bValidado = False

                objRetorno = New VelleTo.ValidacaoPDV.SegurancaPDV
                objRetorno = objRetorno.CompareData(HashAtual, lstHash(2))

            End If

            Return bValidado

        Catch ex As Exception
            CriarLog("Erro ao gerar HASH: " & ex.Message & "\\" & ex.StackTrace, "clsNFCe", "ValidarHash_ZenbeZo", False, False, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' On success the list always has three entries in this order: hash, hash_old and Base64
    ''' strDados. Missing values become empty strings. Any error, such as lacking write access to
    ''' HKLM\Software, returns Nothing.
    ''' </summary>
    Public Function GetHashs_ZenbeZo() As List(Of String)
        Try
            Dim regKey, regKey1 As Microsoft.Win32.RegistryKey
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software", True)


            Dim listHash As New List(Of String)

            ' CreateSubKey opens the key if it exists and creates it otherwise, so a first read
            ' leaves an empty HashZenbeZo key behind.
            regKey1 = regKey.CreateSubKey("HashZenbeZo")
            Dim objHash = regKey1.GetValue("hash")
            Dim objHashOld = regKey1.GetValue("hash_old")
            Dim objStrDados = regKey1.GetValue("strDados")

            If objHash Is Nothing Then objHash = ""
            If objHashOld Is Nothing Then objHashOld = ""
            If objStrDados Is Nothing Then objStrDados = ""

            listHash.Add(objHash)
            listHash.Add(objHashOld)
            listHash.Add(objStrDados)

            Return listHash

        Catch ex As Exception
            CriarLog("Erro ao resgatar HASH do registro: " & ex.Message & "\\" & ex.StackTrace, "clsNFCe", "GetHashs_ZenbeZo", False, False, False)
            Return Nothing
        End Try
    End Function

    Public Function GravarHash_Reg_SO(ByVal nCaixa As Integer) As Boolean
        Try
            Dim StrDados As String = ""
            Dim HashAtual As String = GerarHash_ZenbeZo(nCaixa, StrDados)
            Dim regKey, regKey1 As Microsoft.Win32.RegistryKey
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software", True)


            regKey1 = regKey.CreateSubKey("HashZenbeZo")
            Dim objHash = regKey1.GetValue("hash")
            If objHash Is Nothing Then objHash = ""

            ' The stored hash moves to hash_old before the new one is written. After data changes,
            ' the value from the previous write still validates through index 1 of
            ' GetHashs_ZenbeZo. If GerarHash_ZenbeZo failed, an empty hash is stored.
            regKey1.SetValue("hash", HashAtual)
            regKey1.SetValue("hash_old", objHash)
            regKey1.SetValue("strDados", mdlGeral.Base64Encode(StrDados))

            Return True

        Catch ex As Exception
            CriarLog("Erro ao gravar HASH no registro: " & ex.Message & "\\" & ex.StackTrace, "clsNFCe", "GetHashs_ZenbeZo", False, False, False)
            Return False
        End Try
    End Function

    Public Function CalculaDigestValueXML(ByVal strXML As String, Optional ByVal bNFCe As Boolean = False) As String
        Return mdlGeral.CalculaDigestValueXML_MDL(strXML, bNFCe)
    End Function

    ''' <summary>
    ''' The input is parsed with Val, which reads leading digits. "104" and "104x" both give 104 and
    ''' return True. Empty text gives 0, so it returns False, as does any value outside 100, 103,
    ''' 104 and 150.
    ''' </summary>
    Public Function ValidacStatAut(ByVal cStat As String) As Boolean
        Dim cStatInt As Double = Val(cStat)

        If cStatInt = 100 Or cStatInt = 104 Or cStatInt = 103 Or cStatInt = 150 Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

End Class
