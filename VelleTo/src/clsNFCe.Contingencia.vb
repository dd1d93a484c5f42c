' Sends NFC-e notes that were issued offline and saved as XML files in a folder to the
' authorization service, one file at a time, and files each one according to the answer.
' Authorized notes are saved with their protocol and recorded. Correctable rejections are fixed
' and resent. Denied notes get a denial XML, and everything else is moved to dated error folders.
' EnviarContingencia runs a single loop whose steps are joined by labels (MandarVenda, mnd, erro,
' erroProc, semConexao, proximoArquivo); GoTo jumps between them pass state through shared locals
' such as iCStat, wsxMotivo, statusServico, strRetorno and cUF, so the order in which those are
' set matters. Records go to the back-office table through CydeRoArqs when wsArqs is given, and
' otherwise to the DADOS_NFCe table of the local CFe.db3.
Imports CydeRo.Entities
Imports System.Xml
Imports System.Xml.XPath
Imports System.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.IO
Imports System.IO.Path

Imports CIDPrinter
Imports QRCoder
Imports System.Net.Mail
Imports System.Web.Services
Imports systemloja._api
Imports System.Runtime.InteropServices
Imports systemloja._WS
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports LinearEstruturaXML.NFE
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports LinearEstruturaXML
Imports CydeRo

Partial Public Class clsNFCe
    ''' <summary>
    ''' Returns True whenever the file loop completes, even if single files failed, because each
    ''' file has its own Try. It returns False only when a send's first answer is 656 or 108, or
    ''' when an exception escapes the loop. PathFileUnico, when not empty, replaces the default
    ''' *.xml* pattern. bWsLinear turns on the progress form and takes the caixa and filial from the
    ''' file and folder names. A non-Nothing wsArqs turns on back-office records through wsService
    ''' and cn. strRetorno is handed back ByRef holding the last service answer.
    ''' </summary>
    Public Function EnviarContingencia(strPath As String, bGeraQrCode As Boolean,
                           Optional clsEmp As Object = Nothing,
                          Optional strCX As String = "",
                          Optional bWsLinear As Boolean = False,
                          Optional wsArqs As CydeRoArqs = Nothing,
                          Optional ByVal wsService As Object = Nothing,
                          Optional ByVal cn As System.Data.IDbConnection = Nothing,
                          Optional ByVal strNFCeLayout As String = "",
                          Optional ByVal sCaminhoRx As String = "",
                          Optional ByVal PathFileUnico As String = "",
                          Optional ByVal objProcessarXML As Object = Nothing,
                          Optional ByVal objRenneTra As Object = Nothing,
                          Optional ByRef strRetorno As Object = Nothing,
                          Optional rejeicoesConsumoIndevido As Object = Nothing) As Boolean

        ' rsCertif is a late-bound connection to the local CFe.db3, opened only when bWsLinear is
        ' False; it receives the DADOS_NFCe protocol and rejection-count updates.
        Dim rsCertif As Object, dTmpEnvio As Object
        Dim cmbProcessaPend As Object
        Dim strXMLNFCe As Object, objRetCanc As Object
        Dim file As System.IO.FileInfo, dtEmiss As Date, iCheckRX As Integer

        ' The form is shown only in bWsLinear mode, but it is closed and disposed on every exit
        ' path, including the early 656/108 return.
        Dim frmContingencias As New FrmContingencias
        Dim sEstado As String = ""
        ' Read by the three checks that decide whether the original XML is also written to
        ' PendenteProcessamento; while it is False, those checks save the file whatever the key
        ' lookup returns.
        Dim hGeraPendente As Boolean
        Dim strProtocolo As String

        ' Passed to Corrir_XML and read back as its outcome; 100 with a non-empty XML, or 150 on
        ' its own, makes the corrected note go through the authorized path.
        Dim nCount As Integer = 0

        ' Counts sends in a row that produced neither a status message nor an answer; at five the
        ' loop exits and the remaining files stay in the folder for a later run.
        Dim tentativasCorrecao As Integer = 0
        ' Resend attempts made for the current file after a correctable rejection; it is reset per
        ' file, so each file is corrected and resent at most once.
        Dim tentativasCorrecaoXML As Integer = 0


#Region "Variaveis"
        ' statusServico carries a service-level error text set by the send or by the
        ' regional-settings check, and a non-empty value sends the file through the erro handler;
        ' cUF carries the XML text returned by the service calls, which SalvarXML writes to disk
        ' and the logs print.
        Dim statusServico As String = "", wsxMotivo As String = "", cUF As String
        Dim iCStat As Integer
#End Region

        Try

            Dim dtDirNFCe As New IO.DirectoryInfo(strPath)


            Dim arqNFEs() As IO.FileInfo
            Dim i As Integer
            Dim intFilial As Integer = 0

            Dim xmldoc As New XmlDocument()
            Dim strPathProcessado As String
            Dim strPathFile As String = ""
            Dim strHora As String = ""
            Dim iQtdRej As Integer
            Dim cnpjdest As String = ""
            ' Kept as text with "0" as the fallback, so a missing or blank vNF still yields a
            ' value for VlrNFCe.
            Dim vlrNFCe As String = "0"
            Dim codStatus As Integer
            Dim nPed As Object = Nothing
            Dim codStatusInt As Integer
            Dim plugin As clsPlugin = New clsPlugin()
            ' Access key of the current note: the first attribute of infNFe with its
            ' three-character prefix dropped. The 44-digit key layout fixes its digit positions,
            ' and these are cut out below for the record month, series, number and code.
            Dim strProtEnvio As String = ""
            Dim dadosRej As DadosRej = New DadosRej
            Dim strRejeicoes As String
            ' Filled with the authorized XML read back from the file just saved, so the XMLNFCE
            ' column stores exactly what was written to disk.
            Dim strXMLGED As String = ""

#Region "Processar NFCe"
            ' Only the local mode needs the SQLite-style database; the password comes from the
            ' application settings.
            If bWsLinear = False Then
                rsCertif = CreateObject("vbRichClient5.cConnection")
                CriarArquivoLog("strPath = " & strPath)
                rsCertif.OpenDB(AppPath & "\CFe.db3", My.Settings.SenhaBancoPDV, True)
            End If
#End Region


            CriarLog("Enviar Contingencia", , , True)
            ' Replaced by Nothing before each send at MandarVenda, so this initial object is what
            ' callers get back only when no file is sent.
            strRetorno = New LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe()
            Dim statusRetorno As New LinearEstruturaXML.NFE.BaseNF.Servicos.Status.retConsStatServ()

            ' The pattern *.xml* also matches names carrying a caixa suffix, such as
            ' "NFe123.xml.007", which is the form the bWsLinear mode expects.
            If PathFileUnico = "" Then
                arqNFEs = dtDirNFCe.GetFiles("*.xml*")
            Else
                arqNFEs = dtDirNFCe.GetFiles(PathFileUnico)
            End If
            ' Progress runs from 0 to the file count; any error while showing the form is
            ' swallowed so the batch still runs without a visible window.
            If bWsLinear = True Then    'Chamada WsLinear??

                Try
                    frmContingencias.prgFiles.Maximum = arqNFEs.Length
                    frmContingencias.Show()
                Catch ex As Exception
                End Try


            End If

            ' Every file is moved, deleted, recorded or deliberately left in place within its own
            ' iteration; a failure anywhere inside falls to the per-file Catch, so one bad file
            ' does not stop the rest.
            For i = 0 To arqNFEs.Length - 1
                Try
                    ' nPed and iCheckRX are reset so the values written to the records belong to
                    ' this file only.
                    iCheckRX = 0

                    nPed = Nothing

                    file = arqNFEs.GetValue(i)
                    CriarArquivoLog("Arquivo a ser processado: " & strPath & "\" & file.Name)
                    CriarArquivoLog("strCX: " & strCX)

                    ' Clearing the answer fields keeps the previous file's code or message from
                    ' choosing this file's route.
                    statusServico = ""
                    iCStat = 0
                    wsxMotivo = ""
                    tentativasCorrecaoXML = 0
                    If bWsLinear = True Then 'ChamadaWsLinear??
                        ' The last three characters of the file name give the caixa and those of
                        ' the folder path give the filial; for "NFe123.xml.007" in a folder ending
                        ' "LJ012", strCX is "007" and intFilial is Val("012") = 12.
                        strCX = Mid(file.Name, file.Name.Length - 2, 3)
                        CaixaImpressora = strCX 'Modif: 24/08/2018 - Esta exibindo um print que pode causar problema de desempenho
                        intFilial = Val(Mid(strPath, strPath.Length - 2, 3))

                        frmContingencias.lblInfo.Text = file.Name
                        frmContingencias.prgFiles.Value = i
                        frmContingencias.Refresh()
                    End If

                    'Se o arquivo for um PENDENTE não executára os códigos abaixo
                    If InStr(UCase(file.Name), "PENDENTE") > 0 Then
                        ' A name containing PENDENTE in any letter case marks a file that is not a
                        ' contingency; it is moved unsent to NaoProcessados under today's month
                        ' and day and the loop moves on.
                        strPathProcessado = strPath & "\NaoProcessados\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00")
                        ValidaPath(strPathProcessado)
                        FileCopy(strPath & "\" & file.Name, strPathProcessado & "\" & file.Name)
                        Kill(strPath & "\" & file.Name)
                        CriarArquivoLog("Arquivo é um Pendente e não uma Contingencia. Arquivo movido para " & strPathProcessado)
                        Continue For
                    End If

                    ' Files that fail bValidaFile skip sending entirely and go to the ARQ_INV
                    ' branch at the Else near the end of the loop.
                    If bValidaFile(strPath & "\" & file.Name, True) Then

                        Dim bstrRetorno As Boolean

                        Try
                            ' A file that cannot be parsed as XML is moved to ERROS\...\ARQ_INV
                            ' for today and deleted without any record being written.
                            xmldoc.Load(strPath & "\" & file.Name)
                        Catch ex As Exception
                            strPathProcessado = strPath & "\ERROS\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00") & "\ARQ_INV"
                            ValidaPath(strPathProcessado)
                            FileCopy(strPath & "\" & file.Name, strPathProcessado & "\" & file.Name)
                            Kill(strPath & "\" & file.Name)
                            CriarArquivoLog("Arquivo XML inválido(. Arquivo movido para " & strPathProcessado)
                            Continue For
                        End Try


                        Try
                            ' The first attribute of the first child of NFe is taken as the Id and
                            ' the second as the layout version; if either is missing, the file
                            ' goes straight to erroProc with iCStat still 0.
                            strNFCeLayout = xmldoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).Attributes.Item(1).InnerText
                            strProtEnvio = Mid(xmldoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).Attributes.Item(0).InnerText, 4)
                        Catch ex As Exception
                            GoTo erroProc
                        End Try
                        Try
                            ' When strCX is not numeric, the caixa is read from infCpl: three
                            ' characters starting five after "PDV:", so "... PDV: 012" gives
                            ' "012". The value is used only if numeric, and any failure is
                            ' ignored.
                            If Not IsNumeric(strCX) Then
                                sEstado = Trim(Mid(xmldoc.GetElementsByTagName("infCpl").Item(0).ChildNodes(0).InnerText, InStr(xmldoc.GetElementsByTagName("infCpl").Item(0).ChildNodes(0).InnerText, "PDV:") + 5, 3))
                                If IsNumeric(sEstado) Then
                                    strCX = sEstado
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                        Try
                            ' The emission timestamp is the eighth child of ide in layout 3.10 and
                            ' the seventh in 4.00; the first 10 characters give the date and
                            ' characters 12 to 19 give the time, skipping the "T". Other layouts
                            ' leave both untouched.
                            Select Case strNFCeLayout
                                Case "3.10"
                                    dtEmiss = Left(xmldoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(7).InnerText, 10)
                                    strHora = Mid(xmldoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(7).InnerText, 12, 8)
                                Case "4.00"
                                    dtEmiss = Left(xmldoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(6).InnerText, 10)
                                    strHora = Mid(xmldoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(6).InnerText, 12, 8)
                            End Select
                        Catch ex As Exception
                            CriarArquivoLog("Erro... Não foi possível ler dtEmiss do XML")
                        End Try

                        If Not IsDate(dtEmiss) Or String.IsNullOrEmpty(dtEmiss) Then
                            dtEmiss = Date.Now.Date
                        End If

                        ' Back-office checks run only when wsArqs is given, and wsService is then
                        ' called late-bound; a period already closed for the emission date sends
                        ' the file to NaoProcessados without transmitting it.
                        If Not wsArqs Is Nothing Then
                            If wsService.PossuiFechamentoFiscal(intFilial, dtEmiss, False) Then
                                'Já possui fechamento, mover arquivo para pasta não processado
                                strPathProcessado = strPath & "\NaoProcessados\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00")
                                ValidaPath(strPathProcessado)
                                FileCopy(strPath & "\" & file.Name, strPathProcessado & "\" & file.Name)
                                Kill(strPath & "\" & file.Name)
                                CriarArquivoLog("Período com Fechamento Fiscal. Arquivo movido para " & strPathProcessado)
                                Continue For
                            Else
                                ' Wrong regional settings are treated as a service error: iCStat
                                ' 9022 and a non-empty statusServico route the file through erro,
                                ' which files it under ERROS\...\9022.
                                If Not CydeRoArqs.RegionalWindowsOptions() Then
                                    iCStat = 9022
                                    wsxMotivo = "Configuração de opção regional incorreta"
                                    statusServico = wsxMotivo
                                    GoTo erro
                                End If
                            End If
                        End If

                        'tentar pegar o cnpjdest para o xml a ser gerado
                        Try
                            ' The first child of dest is used as the recipient document; a note
                            ' without dest throws here and leaves cnpjdest empty.
                            cnpjdest = xmldoc.GetElementsByTagName("dest").Item(0).ChildNodes.Item(0).InnerText
                        Catch
                            cnpjdest = ""
                        End Try

                        Try
                            ' local-name() matches the elements whatever their namespace; a plain
                            ' path would find nothing in a document that uses the NF-e default
                            ' namespace without a namespace manager.
                            Dim nodeVnf As XmlNode = xmldoc.SelectSingleNode("//*[local-name()='ICMSTot']/*[local-name()='vNF']")
                            If nodeVnf IsNot Nothing Then
                                vlrNFCe = nodeVnf.InnerText
                            Else
                                vlrNFCe = "0"
                            End If

                            If String.IsNullOrWhiteSpace(vlrNFCe) Then
                                vlrNFCe = "0"
                            End If
                        Catch ex As Exception
                            vlrNFCe = "0"
                        End Try

                        'Preciso criar o banco de dados para poder receber os dados das NFC-e transmitidas
                        '   //////////////  CRIAR TABELA   /////////////////

                        Try
                            If Not wsArqs Is Nothing Then
                                ' Makes sure the back-office table for the emission date exists
                                ' before any record is written; failures are only logged, so
                                ' sending still goes ahead.
                                wsService.CriarTabelaWsLinear(dtEmiss)
                            End If
                        Catch ex As Exception
                            CriarArquivoLog("Erro ao criar tabela WSLinear: " & ex.Message & " / " & ex.StackTrace)
                        End Try
' Target of the resend after a successful XML correction; each visit performs a fresh send with
' the current xmldoc.
MandarVenda:
                        ' Clearing the answer first means a Nothing after the send can only come
                        ' from this send, which the check before semConexao relies on.
                        strRetorno = Nothing

                        If Not _sefazServiceBanco Is Nothing Then 'Utilizando Banco de dados? (FOX)
                            ' The two send routes take the same values, but with cUF and
                            ' statusServico in different argument positions, so changes must keep
                            ' each call's own order.
                            bstrRetorno = _sefazServiceBanco.wsAutorizacao(xmldoc.InnerXml, strRetorno, clsEmp.uf, cUF, statusServico, "65", clsEmp, "", bGeraQrCode, False, strNFCeLayout)
                        Else
                            'Não utiliza banco de dados
                            bstrRetorno = wsAutorizacao(xmldoc.InnerXml, strRetorno, clsEmp.uf, "65", clsEmp, cUF, statusServico, "", bGeraQrCode, False, strNFCeLayout, Nothing, "")
                        End If
                        ' A failed send goes to erro: with a status message the file is moved to
                        ' the error folders, and without one it continues to the no-answer check
                        ' and semConexao.
                        If Not bstrRetorno Then
                            GoTo erro
                        End If

                        ' This counter is reset after every answered send. It is raised by
                        ' semConexao.
                        tentativasCorrecao = 0

                        ' ValidaRetornoWS derives iCStat and wsxMotivo from strRetorno; every
                        ' branch below is chosen from these two values.
                        Call ValidaRetornoWS(strNFCeLayout, clsEmp, strRetorno, iCStat, wsxMotivo)

                        CriarArquivoLog("Retorno Sefaz estadual => StrRetorno.cStat: " & strRetorno.cStat & " - " & strRetorno.xMotivo & vbNewLine & " => retXml: " & cUF & vbNewLine)

                        ' These two codes stop the whole batch at once, leave the current and
                        ' remaining files in the folder, and make the method return False.
                        If (iCStat = 656) Or (iCStat = 108) Then    '656 Consumo Indevido / 108 Servico Paralisado
                            CriarArquivoLog("Identificado consumo indevido (656) ou servico paralisado (108) a tentativa de trativa de pendentes será abortada.")
                            rsCertif = Nothing
                            frmContingencias.Close()
                            frmContingencias.Dispose()
                            Return False
                        End If

' Also reached from the 539/613/562/204 correction path, where cUF already holds the corrected
' document and no new send took place.
mnd:
                        ' Codes 100 and 150 both take the authorized path; the protocol XML is
                        ' stored by emission date and filial, for example Filial-03 for intFilial
                        ' 3, as "NFe<key>-procNFe.xml.<caixa>".
                        If iCStat = 100 Or iCStat = 150 Then
                            CriarArquivoLog("Arquivo processado cStat (" & strRetorno.protNFe.infProt.cStat & "):" & strPath & "\" & file.Name)

                            ValidaPath(AppPath & "\NFCe\" & Format(dtEmiss, "MM-yyyy") & "\Dia-" & Format(dtEmiss, "dd") & "\Filial-" & Format(intFilial, "00"))

                            strPathFile = AppPath & "\NFCe\" & Format(dtEmiss, "MM-yyyy") & "\Dia-" & Format(dtEmiss, "dd") & "\Filial-" & Format(intFilial, "00") & "\NFe" & strRetorno.protNFe.infProt.chNFe & "-procNFe.xml." & strCX

                            ' cUF holds the returned protocol XML at this point, so this saved
                            ' file is what strXMLGED reads back next.
                            SalvarXML(cUF, strPathFile)

                            strXMLGED = clsPlugin.ReadFileByteArray(strPathFile)

                            If Not wsArqs Is Nothing Then
                                Try
                                    Dim destination As DateTime
                                    ' Records are partitioned by month: digits 3 and 4 of the key
                                    ' give the two-digit year, prefixed with "20", and digits 5
                                    ' and 6 give the month, and the first day of that month
                                    ' selects the table.
                                    destination = New DateTime(Val("20" & Mid(strProtEnvio, 3, 2)), Val(Mid(strProtEnvio, 5, 2)), 1)

                                    wsArqs = New CydeRoArqs(destination, cn)
                                    wsArqs.ChaveNFe = strProtEnvio

                                    ' A key not yet in the table gets a full record; an existing
                                    ' key only receives the protocol fields through Atualizar.
                                    If Not wsArqs.Buscar().Any Then
                                        ' Motive text is capped at 300 characters; a 412-character
                                        ' motive stores only its first 300.
                                        iQtdRej = wsxMotivo.Length
                                        If iQtdRej > 300 Then iQtdRej = 300

                                        wsArqs.Data = dtEmiss
                                        wsArqs.Datamov = dtEmiss

                                        wsArqs.Hora = strHora
                                        wsArqs.WsCstat = Val(iCStat)
                                        wsArqs.Status_Arq = 1
                                        wsArqs.Check_Rx = iCheckRX

                                        iQtdRej = wsxMotivo.Length
                                        If iQtdRej > 300 Then iQtdRej = 300

                                        wsArqs.WsxMotivo = wsxMotivo.Substring(0, iQtdRej)
                                        wsArqs.WsNProt_Trans = strRetorno.protNFe.infProt.nProt

                                        ' The last four characters of the name are dropped, so
                                        ' "NFe123.xml.007" is stored as "NFe123.xml".
                                        wsArqs.NomeArq = Mid(file.Name, 1, Len(file.Name) - 4)
                                        wsArqs.Caixa = strCX

                                        ' Following the 44-digit key layout, positions 23 to 25
                                        ' give the series, 26 to 34 the note number and 36 to 43
                                        ' the numeric code.
                                        wsArqs.Rv = Mid(strProtEnvio, 36, 8)
                                        wsArqs.Num_Nfce = Mid(strProtEnvio, 26, 9)

                                        wsArqs.Loja = intFilial
                                        wsArqs.WsdhRecbto = strRetorno.protNFe.infProt.dhRecbto.ToString
                                        wsArqs.Tipo_Arq = 2
                                        wsArqs.Serie = Val(Mid(strProtEnvio, 23, 3))
                                        wsArqs.Cpfcnpj = cnpjdest
                                        wsArqs.VlrNFCe = gVgPt(vlrNFCe, True)

                                        wsArqs.XMLNFCE = strXMLGED

                                        ' Inserts the record or updates only the columns that
                                        ' differ from a stored one.
                                        wsArqs.InserirOuAtualizarDiferencas()

                                        ' The original XML is also kept under
                                        ' PendenteProcessamento\LJnnn, named with the key and the
                                        ' caixa padded to three digits (for example "7" becomes
                                        ' "007").
                                        If Not hGeraPendente Or (Not wsArqs.BuscarPorChaves.Any) Then
                                            'Salvando o XML Original 
                                            ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(intFilial, "000"))
                                            SalvarXML(cUF, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(intFilial, "000") & "\NFe" & strProtEnvio & "-ContOff.xml." & Format(Val(strCX), "000"))
                                        End If
                                    Else
                                        ' The update object carries only the protocol, status and
                                        ' XML fields, so Atualizar changes just these on the
                                        ' record found by key.
                                        Dim wsArqsGravarProtocolo As New CydeRoArqs(destination, cn)
                                        wsArqsGravarProtocolo.XMLNFCE = strXMLGED
                                        wsArqsGravarProtocolo.WsdhRecbto = strRetorno.protNFe.infProt.dhRecbto.ToString

                                        wsArqsGravarProtocolo.Check_Rx = iCheckRX
                                        wsArqsGravarProtocolo.WsCstat = Val(iCStat)
                                        wsArqsGravarProtocolo.Status_Arq = 1
                                        iQtdRej = wsxMotivo.Length
                                        If iQtdRej > 300 Then iQtdRej = 300

                                        wsArqsGravarProtocolo.WsxMotivo = wsxMotivo.Substring(0, iQtdRej)
                                        wsArqsGravarProtocolo.WsNProt_Trans = strRetorno.protNFe.infProt.nProt

                                        wsArqs.Atualizar(wsArqsGravarProtocolo)
                                    End If

                                    CriarArquivoLog("Arquivo " & file.Name & " gravado com sucesso na wslinear_arqs.")

                                    ' Processar_NFCe is given 0 for this authorized note; the 8
                                    ' digits from zero-based index 35 of the returned key are the
                                    ' key's numeric code.
                                    If Not objProcessarXML Is Nothing Then
                                        Dim intX As Int64
                                        intX = Convert.ToInt64(strRetorno.protNFe.infProt.chNFe.Substring(35, 8))
                                        objProcessarXML.Processar_NFCe(cUF, 0, intX, Convert.ToInt32(clsEmp.emp_codigo), Convert.ToInt32(strCX), dtEmiss)
                                    End If

                                    ' Hands the saved protocol file name to GED processing
                                    ' together with the filial and key.
                                    If Not objRenneTra Is Nothing Then
                                        objRenneTra.GED_ProcessarEnvio("NFe" & strRetorno.protNFe.infProt.chNFe & "-procNFe.xml." & strCX,
                                                    cUF, intFilial, nPed, True, strProtEnvio)
                                    End If

                                    ' If a cancellation is waiting for this note, it is sent right
                                    ' after authorization; strRetorno and cUF are overwritten by
                                    ' the cancellation answer from here on.
                                    If wsService.wsLinear_VerificaNFeCancPend(strCX, intFilial, strRetorno.protNFe.infProt.dhRecbto.ToString, strProtEnvio) = True Then

                                        cUF = ""
                                        objRetCanc = Nothing
                                        wsCancementoNFCe(strProtEnvio, strRetorno.protNFe.infProt.nProt, strRetorno, clsEmp.uf, "65", clsEmp, cUF, statusServico, objRetCanc, strNFCeLayout, dTmpEnvio, cmbProcessaPend)

                                        CriarArquivoLog("Retorno Cancelamento - cStat: " & strRetorno.cStat & " / strRetXML: " & cUF)

                                        ' Only these two overall answers update the record; the
                                        ' status then depends on the event's own code, where 135
                                        ' or 218 marks it cancelled (Status_Arq 2, Tipo_Arq 4) and
                                        ' anything else marks Status_Arq 5.
                                        If (strRetorno.cstat = 128) Or (strRetorno.cStat = 218) Then
                                            If Not wsArqs Is Nothing Then
                                                destination = New DateTime(Val("20" & Mid(strProtEnvio, 3, 2)), Val(Mid(strProtEnvio, 5, 2)), 1)

                                                wsArqs = New CydeRoArqs(destination, cn)
                                                wsArqs.ChaveNFe = strProtEnvio
                                                Dim wsArqsCancelar As New CydeRoArqs(destination, cn)
                                                wsArqsCancelar.WsNprot_Canc = objRetCanc.nProt

                                                If objRetCanc.cstat = 135 Or objRetCanc.cstat = 218 Then
                                                    wsArqsCancelar.Status_Arq = 2
                                                    wsArqsCancelar.Tipo_Arq = 4
                                                Else
                                                    wsArqsCancelar.Status_Arq = 5
                                                End If

                                                wsArqs.Atualizar(wsArqsCancelar)
                                            End If
                                        End If

                                        ' Processar_NFCe runs with 2 for the cancellation whether
                                        ' or not the record update happened, using the numeric
                                        ' code from the sent key.
                                        If Not objProcessarXML Is Nothing Then
                                            Dim intX As Int64
                                            intX = Convert.ToInt64(strProtEnvio.Substring(35, 8))
                                            objProcessarXML.Processar_NFCe(cUF, 2, intX, Convert.ToInt32(clsEmp.emp_codigo), Convert.ToInt32(strCX), dtEmiss)
                                        End If
                                    End If
                                Catch ex As Exception
                                    ' Any database failure here keeps a copy of the XML under
                                    ' PendenteProcessamento; the name starts with "xNFe" instead
                                    ' of "NFe".
                                    CriarArquivoLog("Erro ao tentar gravar informações no banco retaguarda [1]: " & ex.Message & " / " & ex.StackTrace & " / csql: " & cSql, "EnviarContingencia", "clsNFCe")
                                    'Salvando o XML Original 
                                    ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(intFilial, "000"))
                                    SalvarXML(cUF, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(intFilial, "000") & "\xNFe" & strProtEnvio & "-ContOff.xml." & Format(Val(strCX), "000"))
                                End Try
                            End If

                            ' In local mode the protocol goes to DADOS_NFCe. Digit 35 of the key
                            ' is the emission type: "1" matches CHAVENFE, and any other value
                            ' matches the contingency key in CHAVENFE_CONT.
                            If Not bWsLinear Then
                                If Mid(strRetorno.protNFe.infProt.chNFe, 35, 1) = "1" Then
                                    ' Single quotes in the values are doubled so they stay inside
                                    ' the SQL string literals.
                                    cSql = "UPDATE DADOS_NFCe Set PROTOCOLO = '" & Replace(strRetorno.protNFe.infProt.nProt, "'", "''") & "' where CHAVENFE = '" & Replace(strRetorno.protNFe.infProt.chNFe, "'", "''") & "'"
                                    rsCertif.Execute(cSql)
                                Else
                                    cSql = "UPDATE DADOS_NFCe SET PROTOCOLO = '" & Replace(strRetorno.protNFe.infProt.nProt, "'", "''") & "' where CHAVENFE_CONT = '" & Replace(strRetorno.protNFe.infProt.chNFe, "'", "''") & "'"
                                    rsCertif.Execute(cSql)
                                End If
                                CriarArquivoLog("Atualizar CFe: " & cSql)
                            End If

                            CriarArquivoLog("Apagar Arquivo: " & strPath & "\" & file.Name)
                            ' Dir is checked first because Kill raises an error when the file is
                            ' already gone.
                            If Dir(strPath & "\" & file.Name) <> "" Then Kill(strPath & "\" & file.Name)
                            GoTo proximoArquivo
                        End If

                        ' A send that produced no positive code and no service message leaves the
                        ' file in the folder for the next run.
                        If Not (Val(iCStat) > 0) Then
                            GoTo proximoArquivo
                        End If

' Entered from a failed send, from the regional-settings check, or by falling through after an
' unsuccessful code; only a non-empty statusServico is handled here, and the rest drops to the
' no-answer check below.
erro:
                        If statusServico <> "" Then
                            Dim bCopiado As Boolean = False
                            Try

                                wsxMotivo = statusServico 'mensagem erro conexão
                                ' The error folder is named after the code at entry, padded to
                                ' three digits: 9022 gives "9022", 7 gives "007" and 0 gives
                                ' "000". The code stored in the record is remapped afterwards.
                                strPathProcessado = strPath & "\ERROS\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00") & "\" &
                                                        IIf(Val(iCStat) > 0, Format(Val(iCStat), "000"), "000")

                                ValidaPath(strPathProcessado)

                                'Não verifica se o arquivo já existe no local de destino, caso exista, será SOBRESCRITO
                                'busca arquivo na pasta principal (Processar) retornou erro
                                If Not Dir(strPath & "\" & file.Name) = "" Then FileCopy(strPath & "\" & file.Name, strPathProcessado & "\" & file.Name) : bCopiado = True
                                ' The source file is deleted further down only when the copy above
                                ' ran, so a file never disappears without a copy in ERROS.
                                CriarArquivoLog("Erro arquivo (" & file.Name & ") => " & iCStat & " - " & statusServico)

                                If Not wsArqs Is Nothing Then

                                    If wsxMotivo <> Nothing Then
                                        iQtdRej = wsxMotivo.Length
                                    Else
                                        iQtdRej = 0
                                    End If
                                    If iQtdRej > 300 Then iQtdRej = 300

                                    ' For service errors, the stored code comes from the message
                                    ' text: certificate invalid or missing gives 9007, expired or
                                    ' past its date gives 9008, and every other message gives
                                    ' 9999.
                                    If InStr(wsxMotivo, "Certificado Digital - Inválido ou não inserido") > 0 Then
                                        iCStat = 9007   'Certificado Digital suspenso, inválido ou nao inserido
                                    ElseIf InStr(wsxMotivo, "Certificado Digital - Expirado") > 0 Or InStr(wsxMotivo, "Certificado Digital vencido") > 0 Then
                                        iCStat = 9008   'Certificado Digital vencido
                                    Else
                                        iCStat = 9999
                                    End If
                                    codStatusInt = Val(iCStat)
                                    codStatus = RetornaCodStatus(codStatusInt)

                                    Dim destination As DateTime
                                    ' The same month-partition and insert-or-update pattern as the
                                    ' authorized path; an empty key skips the insert and falls to
                                    ' the update.
                                    destination = New DateTime(Val("20" & Mid(strProtEnvio, 3, 2)), Val(Mid(strProtEnvio, 5, 2)), 1)

                                    wsArqs = New CydeRoArqs(destination, cn)
                                    wsArqs.ChaveNFe = strProtEnvio
                                    If wsArqs.Buscar().Any = False And Not strProtEnvio = "" Then
                                        wsArqs.Data = dtEmiss
                                        wsArqs.Datamov = dtEmiss
                                        wsArqs.Hora = strHora
                                        wsArqs.WsCstat = Val(iCStat)
                                        wsArqs.Status_Arq = codStatus
                                        wsArqs.Check_Rx = iCheckRX
                                        ' Apostrophes become "|", which keeps the length
                                        ' unchanged, so iQtdRej computed beforehand is still a
                                        ' valid cut point.
                                        wsArqs.WsxMotivo = wsxMotivo.Replace("'", "|").Substring(0, iQtdRej)
                                        wsArqs.WsNProt_Trans = ""
                                        wsArqs.NomeArq = Mid(file.Name, 1, Len(file.Name) - 4)
                                        wsArqs.Caixa = strCX
                                        wsArqs.Rv = Mid(strProtEnvio, 36, 8)
                                        wsArqs.Num_Nfce = Mid(strProtEnvio, 26, 9)
                                        wsArqs.Loja = intFilial
                                        wsArqs.WsdhRecbto = ""
                                        wsArqs.Tipo_Arq = 2
                                        wsArqs.ChaveNFe = strProtEnvio
                                        wsArqs.Serie = Val(Mid(strProtEnvio, 23, 3))
                                        wsArqs.Cpfcnpj = cnpjdest
                                        wsArqs.VlrNFCe = gVgPt(vlrNFCe, True)

                                        wsArqs.InserirOuAtualizarDiferencas()

                                        ' Like the authorized path, the original XML is copied to
                                        ' PendenteProcessamento so the failed note is kept outside
                                        ' the error folder.
                                        If Not hGeraPendente Or (Not wsArqs.BuscarPorChaves.Any) Then
                                            'Salvando o XML Original 
                                            ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(intFilial, "000"))
                                            SalvarXML(cUF, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(intFilial, "000") & "\NFe" & strProtEnvio & "-ContOff.xml." & Format(Val(strCX), "000"))
                                        End If
                                    Else
                                        ' Existing records get only code, status, motive and file
                                        ' name updated.
                                        Dim wsArqsAtualizar As New CydeRoArqs(destination, cn)
                                        wsArqsAtualizar.WsCstat = iCStat
                                        wsArqsAtualizar.Status_Arq = codStatus
                                        iQtdRej = wsxMotivo.Length
                                        If iQtdRej > 300 Then iQtdRej = 300
                                        wsArqsAtualizar.WsxMotivo = wsxMotivo.Replace("'", "|").Substring(0, iQtdRej)
                                        wsArqsAtualizar.NomeArq = Mid(file.Name, 1, Len(file.Name) - 4)

                                        wsArqs.Atualizar(wsArqsAtualizar)
                                    End If

                                End If
                            Catch ex As Exception
                                ' When recording fails, the original XML is saved to
                                ' PendenteProcessamento, and the source is still deleted if the
                                ' copy to ERROS succeeded.
                                CriarArquivoLog("Erro ao tentar gravar informações no banco retaguarda [3]:" & ex.Message & " / " & ex.StackTrace & " / csql: " & cSql, "EnviarContingencia", "clsNFCe")
                                'Salvando o XML Original
                                ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(intFilial, "000"))
                                SalvarXML(cUF, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(intFilial, "000") & "\NFe" & strProtEnvio & "-ContOff.xml." & Format(Val(strCX), "000"))
                            End Try

                            CriarArquivoLog("Apagar Arquivo erro [3]: " & strPath & "\" & file.Name)
                            ' The loop continues here, so a service-error file never reaches the
                            ' rejection handling below.
                            If bCopiado Then Kill(strPath & "\" & file.Name)
                            Continue For
                        End If

                        ' No answer and no service message together count as lost connectivity.
                        If strRetorno Is Nothing Then
                            GoTo semConexao
                        End If

                        ' Recomputes iCStat and wsxMotivo from the current answer before the
                        ' rejection codes are matched.
                        Call ValidaRetornoWS(strNFCeLayout, clsEmp, strRetorno, iCStat, wsxMotivo)
                        'Retorno Sefaz estadual
                        CriarArquivoLog("Retorno Sefaz estadual => icStat: " & iCStat & " - " & wsxMotivo & vbNewLine & " => retXml: " & cUF & vbNewLine)

                        If bWsLinear = True Then 'ChamadaWsLinear??
                            frmContingencias.lblInfo.Text = "Tentando Resolver Rejeição: " & iCStat.ToString
                        End If

                        ' Codes listed by the caller in rejeicoesConsumoIndevido skip all
                        ' handling; the file stays in the folder and the loop pauses before the
                        ' next one.
                        Dim item As Object
                        If Not rejeicoesConsumoIndevido Is Nothing Then
                            For Each item In rejeicoesConsumoIndevido
                                If Val(iCStat) = Val(item) Then
                                    GoTo retCancCont
                                End If
                            Next
                        End If

                        ' For these codes Corrir_XML gets the service answer and may resolve the
                        ' note without a resend; on success the corrected XML becomes both xmldoc
                        ' and cUF and control joins the authorized path at mnd.
                        If (Val(iCStat) = 539) Or
                           (Val(iCStat) = 613) Or
                           (Val(iCStat) = 562) Or
                           (Val(iCStat) = 204) Then

                            nCount = 0
                            strXMLNFCe = Corrir_XML(xmldoc.InnerXml, Val(iCStat), Val(strCX), clsEmp, nCount, wsArqs, strRetorno, strProtEnvio)

                            If ((strXMLNFCe <> "") And (nCount = 100)) Or (nCount = 150) Then
                                xmldoc.LoadXml(strXMLNFCe)
                                cUF = xmldoc.InnerXml
                                Threading.Thread.Sleep(300)
                                Call ValidaRetornoWS(strNFCeLayout, clsEmp, strRetorno, iCStat, wsxMotivo)
                                'Retorno Sefaz
                                GoTo mnd
                            Else
                                GoTo erroProc
                            End If


                        ElseIf (Val(iCStat) = 656) Or (Val(iCStat) = 526) Then

                            'Tratamento para rejeição de CONSUMO INDEVIDO!
                            GoTo erroProc

                        ElseIf (Val(iCStat) = 502) Or (Val(iCStat) = 253) Or (Val(iCStat) = 227) Or (Val(iCStat) = 236) Or (Val(iCStat) = 703) Or (Val(iCStat) = 704) Or (Val(iCStat) = 315) _
                            Or (Val(iCStat) = 228) Or (Val(iCStat) = 207) Or (Val(iCStat) = 209) Or (Val(iCStat) = 229) Or (Val(iCStat) = 230) Or (Val(iCStat) = 231) Or (Val(iCStat) = 249) _
                            Or (Val(iCStat) = 213) Or (Val(iCStat) = 245) Or (Val(iCStat) = 270) Or (Val(iCStat) = 271) Or (Val(iCStat) = 272) Or (Val(iCStat) = 273) Or (Val(iCStat) = 247) Then

                            ' A second correctable rejection for the same file stops the retries
                            ' and sends it to erroProc.
                            If tentativasCorrecaoXML = 1 Then GoTo erroProc

                            nCount = 0

                            ' This group is corrected without the answer; any non-empty corrected
                            ' XML is sent again from MandarVenda, and an empty result goes to
                            ' erroProc.
                            strXMLNFCe = Corrir_XML(xmldoc.InnerXml, Val(iCStat), Val(strCX), clsEmp, nCount, wsArqs, Nothing, strProtEnvio)
                            tentativasCorrecaoXML = tentativasCorrecaoXML + 1

                            If strXMLNFCe <> "" Then
                                xmldoc.LoadXml(strXMLNFCe)
                                GoTo MandarVenda 'enviar XML novamente para a SEFAZ
                            Else
                                GoTo erroProc
                            End If

                        ElseIf (Val(iCStat) = 110) Or (Val(iCStat) = 205) Or (Val(iCStat) = 301) Or
                            (Val(iCStat) = 302) Or (Val(iCStat) = 303) Or
                            (Val(iCStat) = 305) Or (Val(iCStat) = 358) Then
                            ' For this group the note is stored as denied: the NFe content and the
                            ' returned XML in cUF are merged by GerarXMLDenegado and saved under
                            ' the day's Denegados folder, named with the key from the answer.
                            Try
                                ValidaPath(AppPath & "\NFCe\" & Format(dtEmiss, "MM-yyyy") & "\Dia-" & Format(dtEmiss, "dd") & "\Filial-" & Format(intFilial, "00") & "\Denegados")
                                strPathFile = AppPath & "\NFCe\" & Format(dtEmiss, "MM-yyyy") & "\Dia-" & Format(dtEmiss, "dd") & "\Filial-" & Format(intFilial, "00") & "\Denegados\NFe" & strRetorno.protNFe.infProt.chNFe & "-DenegNFe.xml." & strCX

                                'Inclusão das Rejeição para o WsLinear e GeraXMLDenegado
                                strRejeicoes = xmldoc.GetElementsByTagName("NFe").Item(0).InnerXml

                                ' The NFe inner XML is wrapped in a fresh NFe element and the
                                ' returned XML is appended after it; the result replaces cUF, so
                                ' later saves write the denial document.
                                cUF = plugin.GerarXMLDenegado("<NFe>" & strRejeicoes & "</NFe>" & cUF, strNFCeLayout)

                                SalvarXML(cUF, strPathFile)

                            Catch excp As Exception
                                CriarArquivoLog("Erro ao copiar/apagar arquivos: " & excp.Message)
                            End Try

                            ' A record failure here is logged and the XML kept in
                            ' PendenteProcessamento, and the source file is not deleted because
                            ' the delete sits inside this Try.
                            Try
                                If Not wsArqs Is Nothing Then

                                    If wsxMotivo <> Nothing Then
                                        iQtdRej = wsxMotivo.Length
                                    Else
                                        iQtdRej = 0
                                    End If
                                    If iQtdRej > 300 Then iQtdRej = 300

                                    codStatusInt = Val(iCStat)
                                    codStatus = RetornaCodStatus(codStatusInt)

                                    Dim destination As DateTime
                                    destination = New DateTime(Val("20" & Mid(strProtEnvio, 3, 2)), Val(Mid(strProtEnvio, 5, 2)), 1)

                                    wsArqs = New CydeRoArqs(destination, cn)
                                    wsArqs.ChaveNFe = strProtEnvio
                                    If wsArqs.Buscar().Any = False And Not strProtEnvio = "" Then

                                        wsArqs.Data = dtEmiss
                                        wsArqs.Datamov = dtEmiss
                                        wsArqs.Hora = strHora
                                        wsArqs.WsCstat = Val(iCStat)
                                        wsArqs.Status_Arq = codStatus
                                        wsArqs.Check_Rx = iCheckRX
                                        wsArqs.WsxMotivo = wsxMotivo.Replace("'", "|").Substring(0, iQtdRej)
                                        wsArqs.WsNProt_Trans = ""
                                        wsArqs.NomeArq = Mid(file.Name, 1, Len(file.Name) - 4)
                                        wsArqs.Caixa = strCX
                                        wsArqs.Rv = Mid(strProtEnvio, 36, 8)
                                        wsArqs.Num_Nfce = Mid(strProtEnvio, 26, 9)
                                        wsArqs.Loja = intFilial
                                        wsArqs.WsdhRecbto = ""
                                        wsArqs.Tipo_Arq = 2
                                        wsArqs.ChaveNFe = strProtEnvio
                                        wsArqs.Serie = Val(Mid(strProtEnvio, 23, 3))
                                        wsArqs.Cpfcnpj = cnpjdest
                                        wsArqs.VlrNFCe = gVgPt(vlrNFCe, True)
                                        wsArqs.InserirOuAtualizarDiferencas()
                                        If Not hGeraPendente Or (Not wsArqs.BuscarPorChaves.Any) Then
                                            'Salvando o XML Original 
                                            ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(intFilial, "000"))
                                            SalvarXML(cUF, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(intFilial, "000") & "\NFe" & strProtEnvio & "-ContOff.xml." & Format(Val(strCX), "000"))
                                        End If

                                    Else
                                        Dim wsArqsAtualizar As New CydeRoArqs(destination, cn)
                                        wsArqsAtualizar.WsCstat = iCStat
                                        wsArqsAtualizar.Status_Arq = codStatus
                                        iQtdRej = wsxMotivo.Length
                                        If iQtdRej > 300 Then iQtdRej = 300
                                        wsArqsAtualizar.WsxMotivo = wsxMotivo.Replace("'", "|").Substring(0, iQtdRej)
                                        wsArqs.Atualizar(wsArqsAtualizar)
                                    End If
                                Else
                                    ' Without wsArqs, the rejection count of the local row matched
                                    ' by contingency key goes up by one.
                                    cSql = "update dados_nfce set qtdrej = qtdrej + 1 where chavenfe_cont = '" & Replace(strProtEnvio, "'", "''") & "'"
                                    rsCertif.Execute(cSql)

                                End If

                                ' Processar_NFCe is given 4 for a denied note.
                                If Not objProcessarXML Is Nothing Then
                                    Dim intX As Int64
                                    intX = Convert.ToInt64(strRetorno.protNFe.infProt.chNFe.Substring(35, 8))
                                    objProcessarXML.Processar_NFCe(cUF, 4, intX, Convert.ToInt32(clsEmp.emp_codigo), Convert.ToInt32(strCX), dtEmiss)
                                End If

                                CriarArquivoLog("Apagar Arquivo: " & strPath & "\" & file.Name)
                                'busca arquivo na pasta principal (Processar) e apaga
                                If Dir(strPath & "\" & file.Name) <> "" Then Kill(strPath & "\" & file.Name)

                                ' Jumps to the one-second pause before the next file.
                                GoTo retCancCont

                            Catch ex As Exception
                                CriarArquivoLog("Erro ao tentar gravar informações no banco retaguarda [14]: " & ex.Message & " / " & ex.StackTrace & " / csql: " & cSql, "EnviarContingencia", "clsNFCe")
                                'Salvando o XML Original 
                                ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(intFilial, "000"))
                                SalvarXML(cUF, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(intFilial, "000") & "\NFe" & strProtEnvio & "-ContOff.xml." & Format(Val(strCX), "000"))
                                GoTo retCancCont
                            End Try

                        End If

' Reached for uncorrectable codes, for failed corrections and when the key or version cannot be
' read.
erroProc:

                        ' Each lookup throws when the element is missing because Item(0) is
                        ' Nothing; the chain tries protNFe, then procEventoNFe, then retInutNFe,
                        ' and ends with an empty string.
                        If bWsLinear = True Then
                            Try
                                strProtocolo = xmldoc.GetElementsByTagName("protNFe").Item(0).InnerXml
                            Catch ex As Exception
                                Try
                                    strProtocolo = xmldoc.GetElementsByTagName("procEventoNFe").Item(0).InnerXml
                                Catch ex2 As Exception
                                    Try
                                        strProtocolo = xmldoc.GetElementsByTagName("retInutNFe").Item(0).InnerXml
                                    Catch ex3 As Exception
                                        strProtocolo = ""
                                    End Try
                                End Try
                            End Try

                            If strProtocolo = "" Then
                                frmContingencias.lblInfo.Text = "Enviando para pasta de erro " & iCStat.ToString
                            Else
                                frmContingencias.lblInfo.Text = "Enviando para pasta de arquivos não processados."
                            End If
                        End If

                        ' A file with no protocol element goes to ERROS under a folder named after
                        ' the unpadded code (0 gives "0"). A file that already carries one goes to
                        ' NAOPROCESSADOS.
                        If strProtocolo = "" Then
                            Dim bCopiado As Boolean = False

                            Try
                                strPathProcessado = strPath & "\ERROS\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00") & "\" & iCStat
                                ValidaPath(strPathProcessado)

                                'Não verifica se o arquivo já existe no local de destino, caso exista, será SOBRESCRITO
                                If Not Dir(strPath & "\" & file.Name) = "" Then
                                    FileCopy(strPath & "\" & file.Name, strPathProcessado & "\" & file.Name)
                                    bCopiado = True
                                    Threading.Thread.Sleep(300)
                                    CriarArquivoLog("Não foi possível enviar a contingência. Arquivo movido para " & strPathProcessado)
                                End If

                                ' The back-office record is written only with wsArqs and a
                                ' non-zero code; every other case increments qtdrej in the local
                                ' table instead.
                                If Not wsArqs Is Nothing And Not (iCStat = 0) Then

                                    If wsxMotivo <> Nothing Then
                                        iQtdRej = wsxMotivo.Length
                                    Else
                                        iQtdRej = 0
                                    End If
                                    If iQtdRej > 300 Then iQtdRej = 300

                                    codStatusInt = Val(iCStat)
                                    codStatus = RetornaCodStatus(codStatusInt)

                                    Dim destination As DateTime
                                    destination = New DateTime(Val("20" & Mid(strProtEnvio, 3, 2)), Val(Mid(strProtEnvio, 5, 2)), 1)

                                    wsArqs = New CydeRoArqs(destination, cn)
                                    wsArqs.ChaveNFe = strProtEnvio
                                    If wsArqs.Buscar().Any = False And Not strProtEnvio = "" Then

                                        wsArqs.Data = dtEmiss
                                        wsArqs.Datamov = dtEmiss
                                        wsArqs.Hora = strHora
                                        wsArqs.WsCstat = Val(iCStat)
                                        wsArqs.Status_Arq = codStatus
                                        wsArqs.Check_Rx = iCheckRX
                                        wsArqs.WsxMotivo = wsxMotivo.Replace("'", "|").Substring(0, iQtdRej)
                                        wsArqs.WsNProt_Trans = ""
                                        wsArqs.NomeArq = Mid(file.Name, 1, Len(file.Name) - 4)
                                        wsArqs.Caixa = strCX
                                        wsArqs.Rv = Mid(strProtEnvio, 36, 8)
                                        wsArqs.Num_Nfce = Mid(strProtEnvio, 26, 9)
                                        wsArqs.Loja = intFilial
                                        wsArqs.WsdhRecbto = ""
                                        wsArqs.Tipo_Arq = 2
                                        wsArqs.ChaveNFe = strProtEnvio
                                        wsArqs.Serie = Val(Mid(strProtEnvio, 23, 3))
                                        wsArqs.Cpfcnpj = cnpjdest
                                        wsArqs.VlrNFCe = gVgPt(vlrNFCe, True)
                                        wsArqs.InserirOuAtualizarDiferencas()

                                        If Not hGeraPendente Or (Not wsArqs.BuscarPorChaves.Any) Then
                                            'Salvando o XML Original 
                                            ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(intFilial, "000"))
                                            SalvarXML(cUF, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(intFilial, "000") & "\NFe" & strProtEnvio & "-ContOff.xml." & Format(Val(strCX), "000"))
                                        End If
                                    Else
                                        Dim wsArqsAtualizar As New CydeRoArqs(destination, cn)
                                        wsArqsAtualizar.WsCstat = iCStat
                                        wsArqsAtualizar.Status_Arq = codStatus
                                        iQtdRej = wsxMotivo.Length
                                        If iQtdRej > 300 Then iQtdRej = 300
                                        wsArqsAtualizar.WsxMotivo = wsxMotivo.Replace("'", "|").Substring(0, iQtdRej)
                                        ' Only this update also refreshes QtdRej, using the count
                                        ' computed by RetornarQtdRej from the record.
                                        wsArqsAtualizar.QtdRej = RetornarQtdRej(wsArqs)

                                        wsArqs.Atualizar(wsArqsAtualizar)

                                    End If

                                Else
                                    cSql = "update dados_nfce set qtdrej = qtdrej + 1 where chavenfe_cont = '" & Replace(strProtEnvio, "'", "''") & "'"
                                    rsCertif.Execute(cSql)
                                End If

                            Catch ex As Exception

                                CriarArquivoLog("Erro ao tentar gravar informações no banco retaguarda [4]: " & ex.Message & " / " & ex.StackTrace & " / csql: " & cSql, "EnviarContingencia", "clsNFCe")
                                'Salvando o XML Original 
                                ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(intFilial, "000"))
                                SalvarXML(cUF, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(intFilial, "000") & "\NFe" & strProtEnvio & "-ContOff.xml." & Format(Val(strCX), "000"))
                            End Try

                            ' The source is deleted only when the copy to ERROS succeeded.
                            CriarArquivoLog("Apagar Arquivo erro [4]: " & strPath & "\" & file.Name)
                            'busca arquivo na pasta principal (Processar) retornou erro
                            If bCopiado Then Kill(strPath & "\" & file.Name)

                        Else
                            ' Files that already hold a protocol are moved under today's
                            ' NAOPROCESSADOS folder with no record written.
                            strPathProcessado = strPath & "\NAOPROCESSADOS\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00")
                            ValidaPath(strPathProcessado)

                            'Não verifica se o arquivo já existe no local de destino, caso exista, será SOBRESCRITO
                            If Not Dir(strPath & "\" & file.Name) = "" Then
                                FileCopy(strPath & "\" & file.Name, strPathProcessado & "\" & file.Name)
                                Threading.Thread.Sleep(300)
                                Kill(strPath & "\" & file.Name)
                            End If


                            CriarArquivoLog("Não foi possível enviar a contingência. Arquivo movido para " & strPathProcessado)
                        End If
                        ' Skips the pause at proximoArquivo, so error files move on at once.
                        Continue For

' Shared exit for listed consumption codes and denied notes, which then wait like a sent file.
retCancCont:
                        GoTo proximoArquivo

semConexao:
                        ' Lost connectivity leaves the file in place; the counter is reset only by
                        ' a send that gets an answer.
                        CriarArquivoLog("Não conseguiu conectar ao servidor Web ==> " & statusServico)

                        ' Five no-answer sends in a row end the loop, and the method still returns
                        ' True.
                        tentativasCorrecao = tentativasCorrecao + 1
                        If tentativasCorrecao >= 5 Then
                            Exit For
                        End If

proximoArquivo:
                        ' One-second pause after each sent file before the next one.
                        Threading.Thread.Sleep(1000)

                    Else
                        ' Files rejected by bValidaFile are copied to today's ARQ_INV folder and
                        ' their record is marked invalid.
                        If bWsLinear = True Then ' Chamada WsLinear??
                            frmContingencias.lblInfo.Text = "Enviando para ARQ_INV"
                        End If

                        strPathProcessado = strPath & "\ERROS\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00") & "\ARQ_INV"

                        ValidaPath(strPathProcessado)

                        'Não verifica se o arquivo já existe no local de destino, caso exista, será SOBRESCRITO
                        If Not Dir(strPath & "\" & file.Name) = "" Then
                            FileCopy(strPath & "\" & file.Name, strPathProcessado & "\" & file.Name)
                            Threading.Thread.Sleep(300)
                        End If

                        CriarArquivoLog("Não foi possível enviar a contingência. Arquivo movido para " & strPathProcessado)
                        Try
                            If Not wsArqs Is Nothing Then

                                Dim destination As DateTime
                                ' The record is looked up by file name, and Atualizar sets code
                                ' 9999, Status_Arq 5 and the "Arquivo Inválido" motive.
                                destination = New DateTime(Val("20" & Mid(strProtEnvio, 3, 2)), Val(Mid(strProtEnvio, 5, 2)), 1)

                                wsArqs = New CydeRoArqs(destination, cn)
                                wsArqs.NomeArq = Mid(file.Name, 1, Len(file.Name) - 4)
                                Dim wsArqsAtualizar As New CydeRoArqs(destination, cn)
                                wsArqsAtualizar.WsCstat = 9999
                                wsArqsAtualizar.Status_Arq = 5
                                wsArqsAtualizar.WsxMotivo = "Arquivo Inválido"

                                wsArqs.Atualizar(wsArqsAtualizar)

                            End If

                        Catch ex As Exception
                            CriarArquivoLog("Erro ao tentar gravar informações no banco retaguarda [7]: " & ex.Message & " / " & ex.StackTrace & " / csql: " & cSql, "EnviarContingencia", "clsNFCe")
                            'Salvando o XML Original 
                            ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(intFilial, "000"))
                            SalvarXML(cUF, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(intFilial, "000") & "\NFe" & strProtEnvio & "-ContOff.xml." & Format(Val(strCX), "000"))

                        End Try

                        ' The source is deleted whenever it still exists, even when the copy above
                        ' was skipped.
                        CriarArquivoLog("Apagar Arquivo erro [7]: " & strPath & "\" & file.Name)
                        'busca arquivo na pasta principal (Processar) retornou erro
                        If Not Dir(strPath & "\" & file.Name) = "" Then Kill(strPath & "\" & file.Name)
                    End If 'Valida Arquivo
                Catch ex As Exception
                    ' Any exception left over from this file's processing lands here; the file
                    ' goes to ARQ_INV and is marked invalid, and the loop carries on with the next
                    ' file.
                    Dim bCopiado As Boolean = False
                    Try
                        If bWsLinear = True Then ' Chamada WsLinear??
                            frmContingencias.lblInfo.Text = "Enviando para ARQ_INV"
                        End If
                        strPathProcessado = strPath & "\ERROS\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00") & "\ARQ_INV"
                        ValidaPath(strPathProcessado)

                        'Não verifica se o arquivo já existe no local de destino, caso exista, será SOBRESCRITO
                        If Not Dir(strPath & "\" & file.Name) = "" Then
                            FileCopy(strPath & "\" & file.Name, strPathProcessado & "\" & file.Name)
                            bCopiado = True
                            Threading.Thread.Sleep(300)
                        End If

                        CriarArquivoLog("Erro ao enviar a contingência: " & ex.Message & " / " & ex.StackTrace & " Arquivo movido para " & strPathProcessado)

                        ' Same by-file-name update as the bValidaFile branch, with code 9999 and
                        ' Status_Arq 5.
                        If Not wsArqs Is Nothing Then
                            Dim destination As DateTime
                            destination = New DateTime(Val("20" & Mid(strProtEnvio, 3, 2)), Val(Mid(strProtEnvio, 5, 2)), 1)

                            wsArqs = New CydeRoArqs(destination, cn)
                            wsArqs.NomeArq = Mid(file.Name, 1, Len(file.Name) - 4)
                            Dim wsArqsAtualizar As New CydeRoArqs(destination, cn)
                            wsArqsAtualizar.WsCstat = 9999
                            wsArqsAtualizar.Status_Arq = 5
                            wsArqsAtualizar.WsxMotivo = "Arquivo Inválido"

                            wsArqs.Atualizar(wsArqsAtualizar)

                        End If

                    Catch exc As Exception
                        ' If the invalid-file update fails, the XML is still saved to
                        ' PendenteProcessamento, and the source is deleted only if it was copied.
                        CriarArquivoLog("Erro ao tentar gravar informações no banco retaguarda [6]: " & exc.Message & " / " & exc.StackTrace & " / csql: " & cSql, "EnviarContingencia", "clsNFCe")
                        'Salvando o XML Original 
                        ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(intFilial, "000"))
                        SalvarXML(cUF, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(intFilial, "000") & "\NFe" & strProtEnvio & "-ContOff.xml." & Format(Val(strCX), "000"))
                    End Try
                    CriarArquivoLog("Apagar Arquivo erro [6]: " & strPath & "\" & file.Name)
                    'busca arquivo na pasta principal (Processar) retornou erro
                    If bCopiado Then Kill(strPath & "\" & file.Name)
                End Try
            Next

            ' The connection object is dropped here and on the early 656/108 return.
            rsCertif = Nothing

            frmContingencias.Close()
            frmContingencias.Dispose()

            ' True means the loop finished, not that every file was authorized.
            EnviarContingencia = True

        Catch ex As Exception

            ' Any error outside the per-file handling closes the form, logs the error and returns
            ' False.
            frmContingencias.Close()
            frmContingencias.Dispose()

            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, , , , True)

            EnviarContingencia = False

        End Try

    End Function
End Class
