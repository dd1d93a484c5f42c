' Works through a folder of pending model-65 receipt XML files, one at a time, by querying the
' authority for each document key and acting on the status code that comes back. Control runs in a
' fixed order: parse the file name and XML, run optional back-office checks on wsArqs, query the
' status, then branch by code. Each branch may call the cancellation or number-voiding service,
' write result XML under AppPath\NFCe, update the wsArqs record, and pass the reply to
' objProcessarXML and objRenneTra. Each file ends up deleted once handled, moved into a dated
' subfolder of strPath, or left in place for a later call. Local state such as XMLDoc, strRetorno,
' the substitute key and the retry counter is shared across files, so some values are reset at the
' top of each iteration or right after use.
Imports System.IO
Imports System.Math
Imports System.Text
Imports System.Xml
Imports CIDPrinter
Imports LinearEstruturaXML
Imports LinearEstruturaXML.NFE.BaseNF.Servicos
Imports CyteDor
Imports Newtonsoft
Imports QRCoder
Imports CydeRo.Entities
Imports System.Xml.Serialization

Partial Public Class clsNFCe

    ''' <summary>
    ''' Processes every pending receipt file in strPath. For each one it queries the authority and,
    ''' by the reply, cancels, archives, records a denial or voids the number, then updates wsArqs,
    ''' objProcessarXML and objRenneTra when they are supplied. Returns False when an improper-use
    ''' or service-stopped reply aborts the run, or when an error escapes the loop. Otherwise it
    ''' returns True.
    ''' </summary>
    Public Function ResolverPendentes(ByVal strPath As String, clsEmp As Object, strCX As String, iFilial As Integer, Optional ByVal wsArqs As Object = Nothing, Optional bWSLinear As Boolean = False,
                                          Optional iTipoConsulta As Integer = 1, Optional pathStorageWS As String = "", Optional objProcessarXML As Object = Nothing,
                                          Optional objRenneTra As Object = Nothing, Optional sCaminhoRX As String = "", Optional ByVal bCanc_Subst As Boolean = False, Optional ByVal strFiltroFiles As String = "", Optional ByVal QtdHorasCanc_Subst As Integer = 168, Optional ByRef strRetorno As Object = Nothing) As Boolean
        ' objFile is the current file, and its Name is always joined to strPath for every load,
        ' copy and delete, so each file is addressed as strPath\Name rather than through FullName.
        Dim objFile As FileInfo
        Dim strRetXML As String
        Dim strArq As String
        Dim caminhoPendente As String
        ' cStat holds the code of the key query only; cancellation and voiding replies are read
        ' from strRetorno and objEvento, and the 501 branches store this query code, not the event
        ' code, in wsArqs.wscstat.
        Dim cStat As Integer
        ' data_Original is the document date. It comes from the WSLINEAR block for -CANC- files
        ' and from the ide date for the others, and it selects the back-office table, the
        ' fiscal-closing check and the dated storage folders.
        Dim data_Original As Date
        Dim idSeq As Integer = 0
        ' Holds either an empty string or an ISO 8601 timestamp with offset, and is passed as the
        ' event time to wsCancementoNFCe.
        Dim strHoraTransmissao As Object
        ' The progress form is created on every call but shown only in bWSLinear mode; every
        ' Return path below closes and disposes it.
        Dim objFrmContingencias As FrmContingencias = New FrmContingencias

        Try
            ' DirectoryInfo does not check that the folder exists when constructed; GetFiles
            ' throws for a missing folder, and that error reaches the outer catch, which returns
            ' False.
            Dim FSO As New DirectoryInfo(strPath)
            Dim objFiles As FileInfo()
            Dim XMLDoc As New XmlDocument
            Dim XMLDocRet As New XmlDocument

            ' Cria uma instância da interface
            Dim objLn As New ClsDAL

            Dim xMotivo As String = ""
            Dim cNFe As String = ""
            Dim bRetConsulta As Boolean = False
            Dim dt_Canc_Subs As String = ""
            Dim iSerie As Integer = 0
            Dim vbNFCeInut As Long = 0
            Dim strVersao As String = "4.00"
            Dim bHomologado As Boolean = False
            Dim bCancelada As Boolean = False
            Dim id_Ged As String = ""
            Dim idGEDArq As Object = Nothing
            ' chNFe_Canc_Subst carries the key used for a cancellation by substitution, and an
            ' empty value means a plain cancellation. It is cleared when each file is parsed and
            ' again right after the cancel call.
            Dim chNFe_Canc_Subst As String = ""
            ' The total is kept as text and converted only when written to wsArqs.vlrNFCe; "0" is
            ' the fallback whenever vNF is missing or blank.
            Dim vbTotalNFCe As String = "0"
            Dim retCanc As Object = Nothing
            Dim strevento As Object = Nothing
            Dim intQtyTentativas As Integer = 0
            Dim xmlCancNfce As String = ""
            Dim xmlProcNFCe As String = ""
            Dim clsPlugin As clsPlugin = New clsPlugin
            Dim vbNFCe As Long = 0
            Dim vbNFCeProtocolo As Long
            Dim nNF As Long = 0
            Dim objDadosRej As New DadosRej
            Dim xmlAux As String = ""
            Dim strAux As String = ""

            CriarLog("Resolver Arquivos Pendentes (" & strPath & ")", "", "", True, False, False)

LogSFT_WSLinear:
            ' strRetorno is ByRef, so the caller receives whatever the last processed file left in
            ' it: a query reply, a cancellation reply, a voiding reply, or Nothing.
            strRetorno = New ConsSitNFe.retConsSitNFe

            ' objEvento is replaced by wsCancementoNFCe with the event reply; the code-128 branch
            ' reads its cStat and xMotivo.
            Dim objEvento As Object = New RecepcaoEvento.infEventoEnv

            ' The default pattern *.xml* also matches names that carry a till suffix after .xml,
            ' such as NFe<key>-Pendente.xml.012. A non-empty strFiltroFiles replaces the pattern
            ' entirely. The list is taken once, so files that arrive during the run wait for the
            ' next call.
            If strFiltroFiles = "" Then
                objFiles = FSO.GetFiles("*.xml*")
            Else
                objFiles = FSO.GetFiles(strFiltroFiles)
            End If

            ' Any error while setting up the progress form is swallowed, so a display problem does
            ' not stop processing.
            If bWSLinear Then
                Try
                    objFrmContingencias.prgFiles.Maximum = objFiles.Length
                    objFrmContingencias.Show()
                Catch ex As Exception

                End Try
            End If

            ' Each file runs inside its own Try. An error not caught deeper reaches the catch at
            ' the bottom of the loop, which moves the file to ARQ_INVALIDO and goes on. An error
            ' raised inside that catch's own move escapes to the outer catch and ends the run.
            For i As Integer = 0 To objFiles.Length - 1
                Try
                    ' These flags and buffers decide naming, GED ids and the XML columns written
                    ' later; resetting them keeps one file's result out of the next. Key, version,
                    ' date and series fields are overwritten by the parsing below.
                    bCancelada = False
                    bHomologado = False
                    idGEDArq = Nothing
                    xmlCancNfce = ""
                    xmlProcNFCe = ""
                    id_Ged = ""

                    objFile = objFiles.GetValue(i)
                    If bWSLinear Then
                        ' In bWSLinear mode the till number comes from the last three characters
                        ' of the file name and overrides the strCX argument. For
                        ' NFe<key>-Pendente.xml.012, Mid starts at Length-2 and yields "012".
                        strCX = Mid(objFile.Name, objFile.Name.Length - 2, 3)
                        objFrmContingencias.lblInfo.Text = objFile.Name
                        objFrmContingencias.prgFiles.Value = i
                        objFrmContingencias.Refresh()
                    End If
                    CriarArquivoLog("Arquivo a ser processado: " & strPath & "\" & objFile.Name, "", "", False, False, False)
                    CriarArquivoLog("strCX: " & strCX, "", "", False, False, False)

                    ' UCase makes the match case-insensitive. A name without PENDENTE anywhere is
                    ' moved to NaoProcessados\MM-yyyy\Dia-dd under strPath, dated by today, and is
                    ' never queried.
                    If InStr(UCase(objFile.Name), "PENDENTE") <= 0 Then
                        caminhoPendente = strPath & "\NaoProcessados\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00")

                        ValidaPath(caminhoPendente)
                        ' Dir returning an empty string means the file is already gone.
                        ' Copy-then-Kill is how this method moves files; if FileCopy throws, Kill
                        ' does not run and the original stays.
                        If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                            FileCopy(strPath & "\" & objFile.Name, caminhoPendente & "\" & objFile.Name)
                            Kill(strPath & "\" & objFile.Name)
                        End If

                        CriarArquivoLog("Arquivo não é um Pendente. Arquivo movido para " & caminhoPendente, "", "", False, False, False)
                        Continue For
                    End If

                    ' When bValidaFile returns False, none of the steps below run and the file
                    ' stays in strPath untouched for the next call.
                    If bValidaFile(strPath & "\" & objFile.Name, False) Then
                        'Carrega o arquivo XML
                        Try
                            ' XMLDoc is shared by all files, and Load replaces its content.
                            ' Several reply branches later reload it with reply XML, so after the
                            ' query it may no longer hold the pending document.
                            XMLDoc.Load(strPath & "\" & objFile.Name)
                        Catch ex As Exception
                            ' An XML file that cannot be parsed goes to
                            ' ERROS\MM-yyyy\Dia-dd\ARQ_INV and is not queried.
                            caminhoPendente = strPath & "\ERROS\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00") & "\ARQ_INV"

                            ValidaPath(caminhoPendente)
                            If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                FileCopy(strPath & "\" & objFile.Name, caminhoPendente & "\" & objFile.Name)
                                Kill(strPath & "\" & objFile.Name)
                            End If

                            CriarArquivoLog("Arquivo XML inválido(. Arquivo movido para " & caminhoPendente, "", "", False, False, False)

                            Continue For
                        End Try

                        Try

                            ' A case-sensitive "-CANC-" in the name marks a pending cancellation.
                            ' Its key, version and date are the 1st, 3rd and 4th children of the
                            ' first child of WSLINEAR, so element order in that block matters.
                            If objFile.Name.IndexOf("-CANC-") > -1 Then
                                chNFe_Canc_Subst = ""

                                cNFe = XMLDoc.GetElementsByTagName("WSLINEAR").Item(0).ChildNodes(0).ChildNodes(0).InnerText
                                strVersao = XMLDoc.GetElementsByTagName("WSLINEAR").Item(0).ChildNodes(0).ChildNodes(2).InnerText
                                data_Original = XMLDoc.GetElementsByTagName("WSLINEAR").Item(0).ChildNodes(0).ChildNodes(3).InnerText

                                ' strevento is the back-office record for the key and supplies the
                                ' wsArqs fields further down. The call is late-bound, so with
                                ' wsArqs set to Nothing it throws, and the catch below moves the
                                ' file to ARQ_INVALIDO.
                                strevento = wsArqs.LocalizarChaveNFCe(cNFe, False)

                                bHomologado = False
                                ' bCancelada True skips the date and till parsing below, and later
                                ' selects the -CANC- file names and the strevento values.
                                bCancelada = True
                            ElseIf objFile.Name.IndexOf("-INUT-") > -1 Then

                            Else
                                ' For a regular file, the version is the second attribute and the
                                ' key the first attribute of the first child of NFe. Mid(...,4)
                                ' drops the first three characters of that attribute, leaving the
                                ' 44-character key in cNFe.
                                strVersao = XMLDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).Attributes.Item(1).InnerText

                                cNFe = Mid(XMLDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).Attributes.Item(0).InnerText, 4)

                                ' These are the 36th to 43rd characters of the key, the eight just
                                ' before its final check character.
                                vbNFCe = Convert.ToInt64(cNFe.Substring(35, 8))

                                ' nNF and iSerie are the 6th and 5th children of the first
                                ' grandchild of NFe, found by position rather than by name; a
                                ' failed implicit conversion lands in the catch below.
                                nNF = XMLDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(5).InnerText

                                iSerie = XMLDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(4).InnerText
                                ' local-name() makes the lookup ignore namespaces, so a
                                ' default-namespace document still matches.
                                Try
                                    ' Tentar buscar o valor de vNF
                                    Dim vNFNode = XMLDoc.SelectSingleNode("//*[local-name()='ICMSTot']/*[local-name()='vNF']")

                                    ' Se o nó for encontrado, atribui o valor
                                    vbTotalNFCe = If(vNFNode Is Nothing, "0", vNFNode.InnerText)

                                    ' Verificar se vbTotalNFCe está vazio ou é nulo
                                    If String.IsNullOrWhiteSpace(vbTotalNFCe) Then
                                        vbTotalNFCe = "0"
                                    End If
                                Catch ex As Exception
                                    ' Se ocorrer uma exceção (ex: tag não encontrada), atribui "0"
                                    vbTotalNFCe = "0"
                                End Try

                                chNFe_Canc_Subst = ""

                                ' In bWSLinear mode a second key is generated for a cancellation
                                ' by substitution. It uses the state code from the key's first two
                                ' characters, the company CNPJ, model 65, the same series, number
                                ' nNF+1 and 9 in the tpAmb argument. For nNF 1234 the new key
                                ' carries number 1235.
                                If bWSLinear Then
                                    Dim nEmpresa As Integer = Convert.ToInt32(cNFe.Substring(0, 2))
                                    Dim cnpjEmpresa As String = clsEmp.cnpj
                                    Dim iTipoChave As Integer = 65
                                    Dim iSerieNF As Integer = iSerie
                                    Dim nNumNFCe As Long = nNF + 1
                                    Dim tpAmb As Integer = 9

                                    ' The date argument is built as dd/MM/yy from today's day plus
                                    ' the key's month (Substring(4,2)) and two-digit year
                                    ' (Substring(2,2)), so it keeps the document's month and year
                                    ' whenever the run happens.
                                    Dim strchave As String = GerarChaveNFe(nEmpresa, cnpjEmpresa, iTipoChave, iSerieNF, nNumNFCe, tpAmb, vbNFCe, idSeq, DateTime.Now.Day.ToString("00") & "/" & cNFe.Substring(4, 2) & "/" & cNFe.Substring(2, 2))

                                    chNFe_Canc_Subst = strchave

                                    CriarLog("Chave para cancelamento por substituição: " & chNFe_Canc_Subst, "", "", False, False, False)

                                    ' retCanc is the back-office record of the substitute key, if
                                    ' any, and after the query it decides whether that key is
                                    ' used. It is assigned only here, so outside bWSLinear mode it
                                    ' stays Nothing for the whole call.
                                    retCanc = wsArqs.LocalizarChaveNFCe(chNFe_Canc_Subst)
                                End If
                                ' bHomologado marks a regular document; only such documents reach
                                ' the number-voiding step when the reply code falls through to it.
                                bHomologado = True
                            End If

                            If Not bCancelada Then

                                ' The date is at a different child position per layout: the 8th
                                ' child for 3.10 and the 7th for 4.00. Left(...,10) keeps the date
                                ' part of a yyyy-MM-ddTHH:mm:ss value, and Mid(...,12,5) keeps
                                ' HH:mm for 4.00. Any other version leaves cAux and dt_Canc_Subs
                                ' unchanged.
                                Select Case strVersao
                                    Case "3.10"
                                        cAux = Left(XMLDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(7).InnerText, 10)
                                    Case "4.00"
                                        cAux = Left(XMLDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(6).InnerText, 10)
                                        dt_Canc_Subs = Mid(XMLDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(6).InnerText, 12, 5)

                                End Select

                                ' For a Date value IsDate is True and its string form is never
                                ' empty, so the date text in cAux is converted implicitly into
                                ' data_Original; the Else branch assigns today's date.
                                If IsDate(data_Original) And Not String.IsNullOrEmpty(data_Original) Then
                                    data_Original = cAux
                                Else
                                    data_Original = Date.Now.Date
                                End If

                                Try
                                    ' When strCX is not numeric, the till is read from the infCpl
                                    ' text. InStr finds "PDV:", and Mid starts five characters
                                    ' later, past the label and one space, taking three
                                    ' characters, so "... PDV: 012 ..." yields "012". A
                                    ' non-numeric result or any error leaves strCX unchanged.
                                    If Not IsNumeric(strCX) Then
                                        Dim strNCx As String = Trim(Mid(XMLDoc.GetElementsByTagName("infCpl").Item(0).ChildNodes(0).InnerText, InStr(XMLDoc.GetElementsByTagName("infCpl").Item(0).ChildNodes(0).InnerText, "PDV:") + 5, 3))

                                        If IsNumeric(strNCx) Then
                                            strCX = strNCx
                                        End If
                                    End If
                                Catch ex As Exception

                                End Try

                            End If

                        Catch ex As Exception
                            ' Any parsing error above, such as a missing element or a bad
                            ' conversion, sends the file to ARQ_INVALIDO\MM-yyyy\Dia-dd\000 and
                            ' skips to the next file.
                            CriarLog("Erro ao tentar validar o arquivo (CANC ou INUT pendentes) :  " & objFile.Name, "", "", False, False, False)
                            caminhoPendente = strPath & "\ARQ_INVALIDO\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00") & "\000"
                            ValidaPath(caminhoPendente)
                            If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                FileCopy(strPath & "\" & objFile.Name, caminhoPendente & "\" & objFile.Name)
                                Kill(strPath & "\" & objFile.Name)
                            End If
                            Continue For
                        End Try

                        ' Both checks run only when wsArqs is supplied. A fiscal closing for this
                        ' branch and date sends the file to NaoProcessados; a False
                        ' RegionalWindowsOptions sends it to ERROS\...\9022. No Dir test precedes
                        ' FileCopy here, so a missing file raises and the loop catch handles it.
                        If wsArqs IsNot Nothing Then
                            If wsArqs.PossuiFechamentoFiscal(iFilial, data_Original, False) Then
                                caminhoPendente = strPath & "\NaoProcessados\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00")

                                ValidaPath(caminhoPendente)
                                FileCopy(strPath & "\" & objFile.Name, caminhoPendente & "\" & objFile.Name)
                                Kill(strPath & "\" & objFile.Name)

                                CriarArquivoLog("Período com Fechamento Fiscal. Arquivo movido para " & caminhoPendente, "", "", False, False, False)
                                Continue For
                            End If

                            If Not wsArqs.RegionalWindowsOptions Then
                                caminhoPendente = strPath & "\ERROS\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00") & "\9022"

                                ValidaPath(caminhoPendente)
                                FileCopy(strPath & "\" & objFile.Name, caminhoPendente & "\" & objFile.Name)
                                Kill(strPath & "\" & objFile.Name)

                                CriarArquivoLog("Configuração de opção regional incorreta. Arquivo movido para " & caminhoPendente, "", "", False, False, False)
                                Continue For
                            End If
                        End If

' The 613 retry below jumps back here with a rebuilt cNFe. strRetorno is cleared first so an
' earlier attempt's reply cannot be read if the query leaves it unset.
ConsultarChave:
                        strRetorno = Nothing

                        If wsArqs IsNot Nothing Then
                            ' With wsArqs present, the standard query is always used and
                            ' iTipoConsulta is ignored. Without it, 2 selects
                            ' ConsultarChaveNFCeWSLinear and any other value the standard query.
                            ' CriarTabelaWsLinear is called with the document date before each
                            ' query, retries included.
                            wsArqs.CriarTabelaWsLinear(data_Original)

                            bRetConsulta = wsConsultaChave(clsEmp, strRetorno, clsEmp.UF, cNFe, "65", strRetXML, strVersao)
                        Else
                            Select Case iTipoConsulta
                                Case 2
                                    bRetConsulta = ConsultarChaveNFCeWSLinear(clsEmp, strRetorno, cNFe, iFilial, strCX,
                                                                                        strRetXML, strVersao)
                                Case Else
                                    bRetConsulta = wsConsultaChave(clsEmp, strRetorno, clsEmp.UF, cNFe, "65", strRetXML, strVersao)

                            End Select
                        End If

                        Try
                            If wsArqs IsNot Nothing Then
                                'Busca o id do arquivo
                                Dim objRet As Object = wsArqs
                                ' The table name is wslinear + key characters 5–6 + key characters
                                ' 3–4 + _arqs, so a key whose characters 3–6 are AAMM gives
                                ' wslinearMMAA_arqs. A record found by key replaces wsArqs, and
                                ' the name is set again on that object.
                                wsArqs.NomeTabela = "wslinear" & Mid(cNFe, 5, 2) & Mid(cNFe, 3, 2) & "_arqs"
                                wsArqs.ChaveNFe = cNFe
                                objRet = wsArqs.LocalizarChaveNFCe(cNFe, False)
                                ' wsArqs is ByVal, so replacing it changes only the local
                                ' variable; the caller's variable still refers to the object it
                                ' passed, while the writes below go to whichever object is
                                ' current.
                                If objRet IsNot Nothing Then wsArqs = objRet
                                wsArqs.NomeTabela = "wslinear" & Mid(cNFe, 5, 2) & Mid(cNFe, 3, 2) & "_arqs"

                                ' A record whose NFeDevol is non-zero (logged as already cancelled
                                ' by an NF-e) is moved to CANCELADOS_NFE. The Continue For sits
                                ' inside the file-exists test, so if the file is already gone,
                                ' handling goes on to the query result.
                                If wsArqs.NFeDevol <> 0 Then
                                    CriarArquivoLog("A NFCe " & cNFe & " já está cancelada pela NFe " & wsArqs.NFeDevol, "", "", False, False, False)
                                    caminhoPendente = strPath & "\CANCELADOS_NFE\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00") & "\000"
                                    ValidaPath(caminhoPendente)
                                    If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                        FileCopy(strPath & "\" & objFile.Name, caminhoPendente & "\" & objFile.Name)
                                        Kill(strPath & "\" & objFile.Name)
                                        Continue For
                                    End If
                                End If

                                ' A regular document fills the record from the file: tipo_arq 3
                                ' (the IIf yields 3 inside this branch), till, date, HH:mm time,
                                ' name, number code, number, series and total. A -CANC- document
                                ' copies these from strevento with tipo_arq 4, keeping
                                ' data_Original as datamov.
                                If Not bCancelada Then
                                    wsArqs.tipo_arq = IIf(bCancelada, 4, 3)

                                    wsArqs.Loja = iFilial
                                    wsArqs.caixa = strCX
                                    wsArqs.data = data_Original.ToString("yyyy-MM-dd")
                                    wsArqs.datamov = data_Original.ToString("yyyy-MM-dd")
                                    wsArqs.Hora = dt_Canc_Subs
                                    wsArqs.NomeArq = objFile.Name
                                    wsArqs.RV = vbNFCe
                                    wsArqs.num_nfce = nNF
                                    wsArqs.serie = iSerie
                                    wsArqs.vlrNFCe = gVgPt(vbTotalNFCe, True)
                                    wsArqs.check_Rx = 1
                                Else

                                    wsArqs.tipo_arq = 4

                                    ' If strevento is Nothing, these late-bound reads throw and
                                    ' the catch below logs the error and saves the reply.
                                    wsArqs.Loja = strevento.loja

                                    wsArqs.caixa = strevento.caixa

                                    wsArqs.data = Convert.ToDateTime(strevento.data).ToString("yyyy-MM-dd")

                                    wsArqs.datamov = data_Original.ToString("yyyy-MM-dd")

                                    wsArqs.Hora = strevento.hora

                                    wsArqs.NomeArq = strevento.nomearq

                                    wsArqs.RV = strevento.rv

                                    wsArqs.num_nfce = strevento.num_nfce

                                    wsArqs.serie = strevento.serie

                                    wsArqs.vlrNFCe = strevento.vlrNFCe

                                    wsArqs.check_Rx = 1
                                End If
                            End If
                        Catch ex As Exception
                            ' A failure here is logged and the query reply is saved under
                            ' AppPath\NFCe\PendenteProcessamento\LJnnn; Format gives LJ007 for
                            ' branch 7 and suffix .012 for till "12". Processing still goes on to
                            ' the reply handling.
                            CriarArquivoLog("Pendente - Erro ao tentar gravar informações no banco retaguarda [1]: " &
                                ex.Message & " / " & ex.StackTrace & " / csql: " & cSql, "ResolverPendentes", "clsNFCe", False, False, False)
                            ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000"))
                            If Not bCancelada Then
                                SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-Pendente.xml." & Format(Val(strCX), "000"))
                            Else
                                SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-CANC-Pendente.xml." & Format(Val(strCX), "000"))
                            End If
                        End Try

                        ' If the query itself failed, nothing below runs and the file stays in
                        ' strPath for the next call.
                        If bRetConsulta Then

                            ' pathStorageWS is rebuilt as AppPath\NFCe\MM-yyyy\Dia-dd\Filial-nn
                            ' from the document date and branch, so the argument value is replaced
                            ' whenever the query succeeds. The three subfolders are created up
                            ' front for the branches below.
                            pathStorageWS = AppPath & "\NFCe\" & Format(data_Original, "MM-yyyy") & "\Dia-" & Format(data_Original, "dd") & "\Filial-" & Format(iFilial, "00")
                            ValidaPath(pathStorageWS & "\Cancelamentos")
                            ValidaPath(pathStorageWS & "\Inutilizados")
                            ValidaPath(pathStorageWS & "\Denegados")

                            System.Threading.Thread.Sleep(300)

                            ' The branch below is chosen from the cStat and xMotivo passed to
                            ' ValidaRetornoWS, not from strRetorno's own fields.
                            ValidaRetornoWS(strVersao, clsEmp, strRetorno, cStat, xMotivo)

                            CriarArquivoLog("Retorno Consulta Sefaz estadual => StrRetorno.cStat: " & cStat & " - " & xMotivo & vbNewLine &
                                " => retXml: " & strRetXML & vbNewLine, "", "", False, False, False)

                            If cStat = 100 Or cStat = 150 Then
                                'SE A NFCE ESTÁ AUTORIZADA NO BANCO DE DADOS DA SEFAZ POR PADRÃO IREMOS CANCELAR.

                                If bWSLinear Then
                                    objFrmContingencias.lblInfo.Text = "NFCe pendente transmitida(nProt:" & strRetorno.protNFe.infProt.nProt & ") = CANCELAR..."
                                    objFrmContingencias.Refresh()
                                End If

                                ' The age of the authorization is measured from dhRecbto. CInt
                                ' rounds TotalHours to the nearest whole hour, so 167.6 hours
                                ' counts as 168 and already meets the default QtdHorasCanc_Subst
                                ' of 168.
                                Dim dtRecebimento As Date = Date.Parse(strRetorno.protNFe.infProt.dhRecbto)

                                Dim dt_ativo = Date.Now
                                Dim difDt As TimeSpan = New TimeSpan(dt_ativo.Ticks - dtRecebimento.Ticks)
                                Dim horasTransmissao As Integer = CInt(difDt.TotalHours)

                                ' The XML declaration is removed so the reply can be concatenated
                                ' inside the nfeProc wrapper.
                                strRetXML = Replace(strRetXML, "<?xml version=""1.0"" encoding=""utf-8""?>", "")

                                ' The pending file is read again into XMLDocRet. If AssinarValidar
                                ' returns True its output xmlAux is wrapped, otherwise the file's
                                ' own InnerXml. The wrapper always says versao 4.00 and puts the
                                ' reply after the document.
                                XMLDocRet.Load(strPath & "\" & objFile.Name)

                                xmlAux = XMLDocRet.InnerXml

                                If Me.AssinarValidar(xmlAux, strAux, xmlAux, clsEmp, True, True) Then
                                    XMLDocRet.LoadXml("<nfeProc versao=""" & "4.00" & """>" & xmlAux & strRetXML & "</nfeProc>")
                                Else
                                    XMLDocRet.LoadXml("<nfeProc versao=""" & "4.00" & """>" & XMLDocRet.InnerXml & strRetXML & "</nfeProc>")
                                End If

                                ' id_Ged holds the authorization protocol number and is stored as
                                ' WsNprot_trans by the 501 and rejection branches.
                                id_Ged = strRetorno.protNFe.infProt.nProt
                                ' The substitute key survives only when retCanc exists and its
                                ' WsCstat is 100, 150 or 135, its tipo_arq is 2, or bCanc_Subst is
                                ' set. WsCstat 100 keeps it; WsCstat 0 with tipo_arq 3 and
                                ' bCanc_Subst False clears it and makes this a plain cancellation.
                                If retCanc IsNot Nothing Then
                                    If retCanc.WsCstat <> 100 And retCanc.WsCstat <> 150 And retCanc.WsCstat <> 135 And retCanc.tipo_arq <> 2 And Not bCanc_Subst Then
                                        chNFe_Canc_Subst = ""
                                    End If
                                Else
                                    chNFe_Canc_Subst = ""
                                End If

                                ' An event time is set only when the receipt is dated today and
                                ' its dhRecbto text compares later than now; then dhRecbto plus 30
                                ' seconds is sent as yyyy-MM-ddTHH:mm:ss with offset. In every
                                ' other case, parse failure included, the text is empty.
                                Try
                                    Dim data_doc As Date = Convert.ToDateTime(CDate(XMLDocRet.GetElementsByTagName("dhRecbto").Item(0).ChildNodes(0).InnerText))
                                    Dim dataDoc As String = data_doc.ToString("yyyy-MM-dd")
                                    Dim dataHoraNow As String = Convert.ToDateTime(DateTime.Now).ToString("yyyy-MM-dd")
                                    If dataDoc = dataHoraNow And XMLDocRet.GetElementsByTagName("dhRecbto").Item(0).ChildNodes(0).InnerText > Convert.ToDateTime(DateTime.Now) Then
                                        data_doc = XMLDocRet.GetElementsByTagName("dhRecbto").Item(0).ChildNodes(0).InnerText
                                        data_doc = data_doc.AddSeconds(30)
                                        strHoraTransmissao = data_doc.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'sszzz")
                                    Else
                                        strHoraTransmissao = ""
                                    End If
                                Catch ex As Exception
                                    strHoraTransmissao = ""
                                End Try

                                ' strRetXML and objEvento are cleared so wsCancementoNFCe fills
                                ' them fresh: objRet receives the envelope reply, objEvento the
                                ' event reply and strRetXML the reply XML. strRetorno then points
                                ' at the envelope.
                                strRetXML = ""
                                objEvento = Nothing
                                Dim objRet As Object = Nothing
                                wsCancementoNFCe(cNFe, strRetorno.protNFe.infProt.nProt, objRet, clsEmp.uf, "65",
                                                clsEmp, strRetXML, strArq, objEvento, strVersao, chNFe_Canc_Subst, strHoraTransmissao)
                                strRetorno = Nothing
                                strRetorno = objRet

                                'SE A NFCE ESTÁ AUTORIZADA NO BANCO DE DADOS DA SEFAZ CANCELAMOS COM NOVO CÓDIGO
                                CriarArquivoLog("Retorno Cancelamento - cStat: " & strRetorno.cStat & " / strRetXML: " & strRetXML, "", "", False, False, False)

                                ' The substitute key is cleared right after use so it cannot reach
                                ' another cancel call.
                                chNFe_Canc_Subst = ""

                                ' Either code ends the whole run with False, leaving this file and
                                ' all remaining files in strPath. An error while reading cStat is
                                ' ignored and handling continues.
                                Try
                                    If strRetorno.cStat = 656 Or strRetorno.cStat = 108 Then
                                        CriarArquivoLog("Identificado consumo indevido (656) ou servico paralisado (108) tentativa de trativa de pendentes será abortada.", "", "", False, False, False)
                                        objFrmContingencias.Close()
                                        objFrmContingencias.Dispose()
                                        Return False
                                    End If
                                Catch ex As Exception

                                End Try

                                ' For envelope code 128 the event's own cStat decides the outcome.
                                ' Late-bound member names are case-insensitive in VB, so cstat and
                                ' cStat reach the same member.
                                If strRetorno.cstat = 128 Then
                                    CriarArquivoLog("Retorno Cancelamento - strRetEV cStat: " & objEvento.cStat, "", "", False, False, False)

                                    'Cancelado
                                    If objEvento.cstat = 135 Or objEvento.cstat = 218 Then
                                        ' 135 and 218 are handled alike here and in the record
                                        ' update below. XMLDoc now holds the cancellation reply,
                                        ' while XMLDocRet holds the nfeProc.
                                        ' Format(CLng(strCX),"000") throws for a non-numeric till,
                                        ' and the loop catch turns that into a move to
                                        ' ARQ_INVALIDO.
                                        XMLDoc.LoadXml(strRetXML)

                                        ' Files are written only in bWSLinear mode; pathStorageWS
                                        ' is never empty here because it was just rebuilt. A
                                        ' regular document is saved as -procNFe, and both XMLs are
                                        ' read back into xmlCancNfce and xmlProcNFCe for the
                                        ' record. A -CANC- document keeps the -CANC-Pendente name
                                        ' and leaves xmlProcNFCe empty.
                                        If bWSLinear And Not pathStorageWS.Trim = "" Then
                                            SalvarXML(XMLDoc.InnerXml, pathStorageWS & "\Cancelamentos\NFe" & cNFe & "-CancNFe.xml." & Format(CLng(strCX), "000"))
                                            xmlCancNfce = clsPlugin.ReadFileByteArray(pathStorageWS & "\Cancelamentos\NFe" & cNFe & "-CancNFe.xml." & Format(CLng(strCX), "000"))
                                            If Not bCancelada Then
                                                SalvarXML(XMLDocRet.InnerXml, pathStorageWS & "\NFe" & cNFe & "-procNFe.xml." & Format(CLng(strCX), "000"))
                                                xmlProcNFCe = clsPlugin.ReadFileByteArray(pathStorageWS & "\NFe" & cNFe & "-procNFe.xml." & Format(CLng(strCX), "000"))
                                            Else
                                                SalvarXML(XMLDocRet.InnerXml, pathStorageWS & "\NFe" & cNFe & "-CANC-Pendente.xml." & Format(CLng(strCX), "000"))
                                            End If

                                            If bWSLinear Then
                                                objFrmContingencias.lblInfo.Text = "NFCe pendente CANCELADA!!!"
                                                objFrmContingencias.Refresh()
                                            End If
                                        End If

                                        ' ProcessarCancelamento receives the company code as
                                        ' Int32, the key and the current wsArqs object.
                                        If objProcessarXML IsNot Nothing Then
                                            vbNFCeProtocolo = Convert.ToInt64(cNFe.Substring(35, 8))
                                            objProcessarXML.ProcessarCancelamento(Convert.ToInt32(clsEmp.emp_codigo), cNFe, wsArqs)
                                        End If

                                    ElseIf objEvento.cstat = 501 And horasTransmissao >= QtdHorasCanc_Subst Then
                                        'SE A NFCE JÁ ESTIVER CANCELADA COM MAIS DE 168 HORAS ELA NÃO PODERÁ SER SUBSTITUÍDA E O XML DE PROCESSAMENTO SERÁ CRIADO DENTRO DO PADRÃO
                                        Try
                                            ' Replace is case-sensitive by default and swaps the
                                            ' exact text Pendente, so NFe<key>-Pendente.xml.012
                                            ' becomes NFe<key>--procNFe.xml.012 and keeps the till
                                            ' suffix. Save errors are only logged.
                                            pathStorageWS = AppPath & "\NFCe\" & Format(data_Original, "MM-yyyy") & "\Dia-" & Format(data_Original, "dd") & "\Filial-" & Format(iFilial, "00")
                                            ValidaPath(pathStorageWS)

                                            If Not bCancelada Then
                                                SalvarXML(XMLDocRet.InnerXml, pathStorageWS & "\" & Replace(objFile.Name, "Pendente", "-procNFe"))
                                                xmlProcNFCe = clsPlugin.ReadFileByteArray(pathStorageWS & "\" & Replace(objFile.Name, "Pendente", "-procNFe"))
                                            Else
                                                SalvarXML(XMLDocRet.InnerXml, pathStorageWS & "\" & Replace(objFile.Name, "Pendente", "-CANC-Pendente"))
                                            End If

                                        Catch ex As Exception
                                            CriarLog("Erro ao salvar o arquivo " & objFile.Name & " em " & pathStorageWS, "", "", False, False, False)
                                        End Try

                                        If objProcessarXML IsNot Nothing Then
                                            ' Processa a Resposta do WebService da SEFAZ
                                            ' Converte parametro de codigo da empresa (bug anterior ao PDV Client)
                                            vbNFCeProtocolo = Convert.ToInt64(cNFe.Substring(35, 8))
                                            ' Here Processar_NFCe receives the cancellation reply
                                            ' XML with mode 0. The other calls pass 2 for code
                                            ' 101, 4 for a denial and 1 for a voided number.
                                            objProcessarXML.Processar_NFCe(strRetXML, 0, vbNFCeProtocolo, Convert.ToInt32(clsEmp.emp_codigo), Convert.ToInt32(strCX), data_Original)
                                        End If
                                    Else
                                        ' For any other event code, a file still inside the window
                                        ' stays in strPath so a later run can try again. At 100
                                        ' hours with the default 168 the file is skipped; at
                                        ' exactly 168 a non-501 code also skips it, because the
                                        ' test is <=.
                                        If horasTransmissao <= QtdHorasCanc_Subst Then
                                            Continue For
                                        End If

                                        Try
                                            ' Past the window the file is copied to
                                            ' Rejeicao_canc\MM-yyyy\Dia-dd\<event cStat>, dated by
                                            ' the document, and the original is deleted after the
                                            ' record update. If the copy fails, the file goes to
                                            ' ARQ_INVALIDO instead.
                                            caminhoPendente = strPath & "\Rejeicao_canc\" & Format(data_Original, "MM-yyyy") & "\Dia-" & Format(data_Original, "dd") & "\" & objEvento.cStat
                                            ValidaPath(caminhoPendente)
                                            FileCopy(strPath & "\" & objFile.Name, caminhoPendente & "\" & objFile.Name)
                                        Catch ex As Exception
                                            CriarArquivoLog("Erro ao copiar para pasta Rejeicao_canc: " &
                                            ex.Message & " / " & ex.StackTrace, "", "", False, False, False)

                                            caminhoPendente = strPath & "\ARQ_INVALIDO\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00") & "\000"
                                            ValidaPath(caminhoPendente)
                                            If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                                FileCopy(strPath & "\" & objFile.Name, caminhoPendente & "\" & objFile.Name)
                                                Kill(strPath & "\" & objFile.Name)
                                                Continue For
                                            End If
                                        End Try
                                    End If

                                    ' Record status follows the event code. 135 and 218 give
                                    ' status 2, with wscstat stored as 135 even for 218. 501 gives
                                    ' status 1 with the query's cStat and xMotivo and the
                                    ' authorization protocol. Any other code is mapped through
                                    ' RetornaCodStatus.
                                    Try
                                        If wsArqs IsNot Nothing Then
                                            If objEvento.cstat = 135 Or objEvento.cstat = 218 Then
                                                wsArqs.status_arq = 2
                                                wsArqs.wscstat = 135
                                                wsArqs.wsxmotivo = objEvento.xMotivo

                                                wsArqs.check_rx = 1

                                            ElseIf objEvento.cStat = 501 Then
                                                wsArqs.status_arq = 1
                                                wsArqs.WsNprot_trans = id_Ged
                                                wsArqs.wscstat = cStat
                                                wsArqs.wsxmotivo = xMotivo

                                                wsArqs.check_rx = 1

                                            Else
                                                wsArqs.status_arq = RetornaCodStatus(CInt(Val(Trim(objEvento.cStat))))
                                                wsArqs.wscstat = objEvento.cStat
                                                wsArqs.wsxmotivo = objEvento.xMotivo
                                            End If

                                            ' The XML properties are assigned only when the
                                            ' matching buffer is non-empty, so outside bWSLinear
                                            ' mode neither is set here.
                                            If Not String.IsNullOrEmpty(xmlCancNfce) Then
                                                wsArqs.XMLNFCE_CANC = xmlCancNfce
                                            End If
                                            If Not String.IsNullOrEmpty(xmlProcNFCe) Then
                                                wsArqs.XMLNFCE = xmlProcNFCe
                                            End If
                                            ' Every branch uses the same order:
                                            ' RemoverDadosChaveNormal for the key, a 300 ms pause,
                                            ' an id lookup by key, then Gravar. VB's Or does not
                                            ' short-circuit, so the id is looked up again even
                                            ' when Gravar fails. Either a False from Gravar or an
                                            ' id of 0 saves the reply under PendenteProcessamento.
                                            wsArqs.RemoverDadosChaveNormal(cNFe)

                                            System.Threading.Thread.Sleep(300)

                                            wsArqs.id = wsArqs.RetoronaIDporChave(cNFe)

                                            If Not CBool(wsArqs.Gravar(True)) Or wsArqs.RetoronaIDporChave(cNFe) = 0 Then
                                                CriarArquivoLog("Pendente - Erro ao tentar gravar informações no banco retaguarda [2] / csql: " & cSql, "ResolverPendentes", "clsNFCe", False, False, False)
                                                ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000"))
                                                If Not bCancelada Then
                                                    SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-Pendente.xml." & Format(Val(strCX), "000"))
                                                Else
                                                    SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-CANC-Pendente.xml." & Format(Val(strCX), "000"))
                                                End If
                                            End If

                                            CriarArquivoLog("Arquivo " & objFile.Name & " gravado com sucesso na wslinear_arqs.", "", "", False, False, False)

                                        End If
                                    Catch ex As Exception
                                        ' On an exception the file is copied to ARQ_INVALIDO, the
                                        ' reply saved under PendenteProcessamento and the original
                                        ' deleted. The loop then moves on, skipping the GED step.
                                        CriarArquivoLog("Erro ao atualizar arquivo de Cancelamento: " &
                                       ex.Message & " / " & ex.StackTrace, "", "", False, False, False)

                                        caminhoPendente = strPath & "\ARQ_INVALIDO\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00") & "\000"
                                        ValidaPath(caminhoPendente)
                                        If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                            FileCopy(strPath & "\" & objFile.Name, caminhoPendente & "\" & objFile.Name)
                                        End If

                                        CriarArquivoLog("Pendente - Erro ao tentar gravar informações no banco retaguarda [2]: " &
                                   ex.Message & " / " & ex.StackTrace & " / csql: " & cSql, "ResolverPendentes", "clsNFCe", False, False, False)
                                        ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000"))
                                        If Not bCancelada Then
                                            SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-Pendente.xml." & Format(Val(strCX), "000"))
                                        Else
                                            SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-CANC-Pendente.xml." & Format(Val(strCX), "000"))
                                        End If
                                        If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                            Kill(strPath & "\" & objFile.Name)
                                        End If
                                        Continue For
                                    End Try

                                    ' The GED step runs only after a successful cancel event;
                                    ' idGEDArq was reset to Nothing at the top of the iteration.
                                    Try
                                        If objRenneTra IsNot Nothing Then
                                            If objEvento.cstat = 135 Or objEvento.cstat = 218 Then
                                                objRenneTra.GED_ProcessarEnvio("NFe" & cNFe & "-CancNFe.xml." & Format(CLng(strCX), "000"), strRetXML, iFilial, idGEDArq)
                                            End If
                                        End If
                                    Catch ex As Exception
                                        CriarArquivoLog("Erro ao atualizar idGED: " & ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
                                    End Try

                                    ' The outcome is now in the record and storage folders, so the
                                    ' pending original is removed.
                                    If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                        Kill(strPath & "\" & objFile.Name)
                                    End If

                                ElseIf strRetorno.cstat = 501 And horasTransmissao >= QtdHorasCanc_Subst Then
                                    ' A top-level 501 past the window is handled like the
                                    ' event-level 501. The nfeProc is stored under the -procNFe
                                    ' name, the record is marked status 1 with the query's cStat,
                                    ' and Processar_NFCe is called with mode 0. XMLNFCE is
                                    ' assigned here even when xmlProcNFCe is empty.
                                    Try
                                        pathStorageWS = AppPath & "\NFCe\" & Format(data_Original, "MM-yyyy") & "\Dia-" & Format(data_Original, "dd") & "\Filial-" & Format(iFilial, "00")
                                        ValidaPath(pathStorageWS)

                                        If Not bCancelada Then
                                            SalvarXML(XMLDocRet.InnerXml, pathStorageWS & "\" & Replace(objFile.Name, "Pendente", "-procNFe"))
                                            xmlProcNFCe = clsPlugin.ReadFileByteArray(pathStorageWS & "\" & Replace(objFile.Name, "Pendente", "-procNFe"))
                                        Else
                                            SalvarXML(XMLDocRet.InnerXml, pathStorageWS & "\" & Replace(objFile.Name, "Pendente", "-CANC-Pendente"))
                                        End If

                                    Catch ex As Exception
                                        CriarLog("Erro ao salvar o arquivo " & objFile.Name & " em " & pathStorageWS, "", "", False, False, False)
                                    End Try

                                    Try

                                        If wsArqs IsNot Nothing Then

                                            wsArqs.status_arq = 1
                                            wsArqs.WsNprot_trans = id_Ged
                                            wsArqs.wscstat = cStat
                                            wsArqs.wsxmotivo = xMotivo

                                            wsArqs.check_rx = 1

                                            wsArqs.XMLNFCE = xmlProcNFCe

                                            wsArqs.RemoverDadosChaveNormal(cNFe)

                                            System.Threading.Thread.Sleep(300)

                                            wsArqs.id = wsArqs.RetoronaIDporChave(cNFe)

                                            If Not CBool(wsArqs.Gravar(True)) Or wsArqs.RetoronaIDporChave(cNFe) = 0 Then
                                                CriarArquivoLog("Pendente - Erro ao tentar gravar informações no banco retaguarda [0] / csql: " & cSql, "ResolverPendentes", "clsNFCe", False, False, False)
                                                ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000"))
                                                If Not bCancelada Then
                                                    SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-Pendente.xml." & Format(Val(strCX), "000"))
                                                Else
                                                    SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-CANC-Pendente.xml." & Format(Val(strCX), "000"))
                                                End If
                                            End If

                                        End If

                                    Catch ex As Exception
                                        CriarArquivoLog("Não foi possível gravar na tabela do wslinear: " &
                                        ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
                                    End Try

                                    If objProcessarXML IsNot Nothing Then
                                        ' Processa a Resposta do WebService da SEFAZ
                                        ' Converte parametro de codigo da empresa (bug anterior ao PDV Client)
                                        vbNFCeProtocolo = Convert.ToInt64(cNFe.Substring(35, 8))
                                        objProcessarXML.Processar_NFCe(strRetXML, 0, vbNFCeProtocolo, Convert.ToInt32(clsEmp.emp_codigo), Convert.ToInt32(strCX), data_Original)
                                    End If

                                    If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                        Kill(strPath & "\" & objFile.Name)
                                    End If
                                Else
                                    ' Any other envelope code sets the record status from
                                    ' RetornaCodStatus and copies the file to Rejeicao_canc under
                                    ' that code; the original is deleted after this branch. There
                                    ' is no wsArqs check here, so a Nothing wsArqs raises and the
                                    ' catch below moves the file to ARQ_INVALIDO.
                                    Dim iStatus As Integer = RetornaCodStatus(CInt(Val(Trim(strRetorno.cStat))))

                                    Try
                                        wsArqs.status_arq = iStatus
                                        wsArqs.WsNprot_trans = id_Ged
                                        wsArqs.wscstat = strRetorno.cstat
                                        wsArqs.wsxmotivo = strRetorno.xMotivo

                                        wsArqs.RemoverDadosChaveNormal(cNFe)

                                        System.Threading.Thread.Sleep(300)

                                        wsArqs.id = wsArqs.RetoronaIDporChave(cNFe)

                                        If Not CBool(wsArqs.Gravar(True)) Or wsArqs.RetoronaIDporChave(cNFe) = 0 Then
                                            CriarArquivoLog("Pendente - Erro ao tentar gravar informações no banco retaguarda [3] / csql: " & cSql, "ResolverPendentes", "clsNFCe", False, False, False)
                                            ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000"))
                                            If Not bCancelada Then
                                                SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-Pendente.xml." & Format(Val(strCX), "000"))
                                            Else
                                                SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-CANC-Pendente.xml." & Format(Val(strCX), "000"))
                                            End If
                                        End If

                                        Try

                                            caminhoPendente = strPath & "\Rejeicao_canc\" & Format(data_Original, "MM-yyyy") & "\Dia-" & Format(data_Original, "dd") & "\" & strRetorno.cstat
                                            ValidaPath(caminhoPendente)
                                            FileCopy(strPath & "\" & objFile.Name, caminhoPendente & "\" & objFile.Name)
                                        Catch ex As Exception

                                            CriarArquivoLog("Erro ao copiar para pasta Rejeicao_canc: " &
                                            ex.Message & " / " & ex.StackTrace, "", "", False, False, False)

                                            caminhoPendente = strPath & "\ARQ_INVALIDO\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00") & "\000"
                                            ValidaPath(caminhoPendente)
                                            If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                                FileCopy(strPath & "\" & objFile.Name, caminhoPendente & "\" & objFile.Name)
                                                If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                                    Kill(strPath & "\" & objFile.Name)
                                                End If
                                            End If
                                            CriarArquivoLog("Pendente - Erro ao tentar gravar informações no banco retaguarda [3]: " &
                                            ex.Message & " / " & ex.StackTrace & " / csql: " & cSql, "ResolverPendentes", "clsNFCe", False, False, False)
                                            ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000"))
                                            If Not bCancelada Then
                                                SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-Pendente.xml." & Format(Val(strCX), "000"))
                                            Else
                                                SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-CANC-Pendente.xml." & Format(Val(strCX), "000"))
                                            End If
                                            Continue For

                                        End Try

                                    Catch ex As Exception
                                        CriarArquivoLog("Erro ao atualizar arquivo de Cancelamento: " &
                                    ex.Message & " / " & ex.StackTrace, "", "", False, False, False)

                                        caminhoPendente = strPath & "\ARQ_INVALIDO\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00") & "\000"
                                        ValidaPath(caminhoPendente)
                                        If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                            FileCopy(strPath & "\" & objFile.Name, caminhoPendente & "\" & objFile.Name)
                                            Kill(strPath & "\" & objFile.Name)
                                            Continue For
                                        End If
                                    End Try

                                End If

                                ' Final delete for every 100/150 outcome that did not leave the
                                ' loop earlier; the Dir test skips files already moved.
                                If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                    Kill(strPath & "\" & objFile.Name)
                                End If

                            ElseIf cStat = 101 Then
                                ' Code 101 is recorded like a completed cancellation: status 2,
                                ' with the cancel protocol from the first procEventoNFe entry.
                                ' XMLDoc is loaded with the reply while it still carries its
                                ' declaration. The nfeProc appends only the serialized protNFe,
                                ' not the whole reply.
                                XMLDoc.LoadXml(strRetXML)

                                strRetXML = Replace(strRetXML, "<?xml version=""1.0"" encoding=""utf-8""?>", "")

                                XMLDocRet.Load(strPath & "\" & objFile.Name)

                                xmlAux = XMLDocRet.InnerXml

                                If Me.AssinarValidar(xmlAux, strAux, xmlAux, clsEmp, True, True) Then
                                    XMLDocRet.LoadXml("<nfeProc versao=""" & "4.00" & """>" & xmlAux & Replace(Me.objXmlToStrXml(strRetorno.protNFe), "<?xml version=""1.0"" encoding=""utf-8""?>", "") & "</nfeProc>")
                                Else
                                    XMLDocRet.LoadXml("<nfeProc versao=""" & "4.00" & """>" & XMLDocRet.InnerXml & Replace(Me.objXmlToStrXml(strRetorno.protNFe), "<?xml version=""1.0"" encoding=""utf-8""?>", "") & "</nfeProc>")
                                End If

                                ' The -CancNFe file saved here is the query reply held in XMLDoc,
                                ' since no cancel call is made on this path.
                                If bWSLinear And Not pathStorageWS.Trim = "" Then
                                    SalvarXML(XMLDoc.InnerXml, pathStorageWS & "\Cancelamentos\NFe" & cNFe & "-CancNFe.xml." & Format(CLng(strCX), "000"))
                                    xmlCancNfce = clsPlugin.ReadFileByteArray(pathStorageWS & "\Cancelamentos\NFe" & cNFe & "-CancNFe.xml." & Format(CLng(strCX), "000"))
                                    If Not bCancelada Then
                                        SalvarXML(XMLDocRet.InnerXml, pathStorageWS & "\NFe" & cNFe & "-procNFe.xml." & Format(CLng(strCX), "000"))
                                        xmlProcNFCe = clsPlugin.ReadFileByteArray(pathStorageWS & "\NFe" & cNFe & "-procNFe.xml." & Format(CLng(strCX), "000"))
                                    Else
                                        SalvarXML(XMLDocRet.InnerXml, pathStorageWS & "\NFe" & cNFe & "-CANC-Pendente.xml." & Format(CLng(strCX), "000"))
                                    End If
                                End If

                                Try
                                    If wsArqs IsNot Nothing Then
                                        wsArqs.status_arq = 2
                                        ' If procEventoNFe has no first entry, this read raises,
                                        ' and the catch saves the reply under
                                        ' PendenteProcessamento and carries on to Processar_NFCe.
                                        wsArqs.WsNprot_canc = strRetorno.procEventoNFe.item(0).evento.infEvento.detEvento.nProt

                                        wsArqs.wscstat = strRetorno.cStat
                                        wsArqs.wsxmotivo = strRetorno.xMotivo
                                        wsArqs.check_rx = 1

                                        If Not String.IsNullOrEmpty(xmlCancNfce) Then
                                            wsArqs.XMLNFCE_CANC = xmlCancNfce
                                        End If
                                        If Not String.IsNullOrEmpty(xmlProcNFCe) Then
                                            wsArqs.XMLNFCE = xmlProcNFCe
                                        End If

                                        wsArqs.RemoverDadosChaveNormal(cNFe)

                                        System.Threading.Thread.Sleep(300)

                                        wsArqs.id = wsArqs.RetoronaIDporChave(cNFe)

                                        If Not CBool(wsArqs.Gravar(True)) Or wsArqs.RetoronaIDporChave(cNFe) = 0 Then
                                            CriarArquivoLog("Pendente - Erro ao tentar gravar informações no banco retaguarda [4] / csql: " & cSql, "ResolverPendentes", "clsNFCe", False, False, False)
                                            ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000"))
                                            If Not bCancelada Then
                                                SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-Pendente.xml." & Format(Val(strCX), "000"))
                                            Else
                                                SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-CANC-Pendente.xml." & Format(Val(strCX), "000"))
                                            End If
                                        End If

                                    End If
                                Catch ex As Exception
                                    CriarArquivoLog("Pendente - Erro ao tentar gravar informações no banco retaguarda [4]: " &
                                   ex.Message & " / " & ex.StackTrace & " / csql: " & cSql, "ResolverPendentes", "clsNFCe", False, False, False)
                                    ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000"))
                                    If Not bCancelada Then
                                        SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-Pendente.xml." & Format(Val(strCX), "000"))
                                    Else
                                        SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-CANC-Pendente.xml." & Format(Val(strCX), "000"))
                                    End If
                                End Try

                                If objProcessarXML IsNot Nothing Then
                                    ' Processa a Resposta do WebService da SEFAZ
                                    ' Converte parametro de codigo da empresa (bug anterior ao PDV Client)
                                    vbNFCeProtocolo = Convert.ToInt64(cNFe.Substring(35, 8))
                                    ' Mode 2 tells Processar_NFCe that the key was found already
                                    ' in the state handled by this branch, unlike the mode 0 used
                                    ' after a fresh cancellation.
                                    objProcessarXML.Processar_NFCe(strRetXML, 2, vbNFCeProtocolo, Convert.ToInt32(clsEmp.emp_codigo), Convert.ToInt32(strCX), data_Original)
                                End If

                                Try
                                    If objRenneTra IsNot Nothing Then
                                        objRenneTra.ged_processarenvio("NFe" & cNFe & "-CancNFe.xml." & Format(CLng(strCX), "000"), strRetXML, iFilial, idGEDArq)
                                    End If
                                Catch ex As Exception
                                    CriarArquivoLog("Erro ao atualizar idGED: " & ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
                                End Try

                                If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                    Kill(strPath & "\" & objFile.Name)
                                End If
                            Else
                                ' A 613 reply rebuilds the key. If the 44 characters from position
                                ' 91 of xMotivo are numeric they become the key; otherwise the
                                ' 35th character is replaced by 9. Mid past the end returns an
                                ' empty string and IsNumeric of that is False, so a short xMotivo
                                ' takes the second path.
                                If cStat = 613 And intQtyTentativas < 2 Then
                                    If IsNumeric(Mid(xMotivo, 91, 44)) Then
                                        cNFe = Mid(xMotivo, 91, 44)
                                    Else
                                        cNFe = Mid(cNFe, 1, 34) & "9" & Mid(cNFe, 36, 8)
                                    End If

                                    ' The first 43 characters plus Calcula_DV of them form the new
                                    ' key: 34 characters, "9" and 8 characters make 43, and the
                                    ' check character restores 44.
                                    cNFe = Mid(cNFe, 1, 43) & Calcula_DV(Mid(cNFe, 1, 43))
                                    intQtyTentativas += 1
                                    ' This jump queries this same file again with the corrected
                                    ' key, without reading the file back.
                                    ' intQtyTentativas is never reset inside the loop, so the run
                                    ' allows at most two such retries in total, shared by every
                                    ' file.
                                    GoTo ConsultarChave
                                ElseIf cStat = 110 Or cStat = 205 Or cStat = 301 Or cStat = 302 Or cStat = 303 Or cStat = 305 Or cStat = 358 Then
                                    'NFCe Denegada pela SEFAZ
                                    strRetXML = clsPlugin.GerarXMLDenegado("<NFe>" & XMLDoc.GetElementsByTagName("NFe").Item(0).InnerXml & "</NFe>" & strRetXML, strVersao)

                                    ' The denial XML built from the NFe element plus the reply is
                                    ' saved under Denegados only in bWSLinear mode, but it is
                                    ' always what goes to the record fallback and to
                                    ' Processar_NFCe with mode 4.
                                    If bWSLinear And Not pathStorageWS.Trim = "" Then
                                        ValidaPath(pathStorageWS & "\Denegados")
                                        SalvarXML(strRetXML, pathStorageWS & "\Denegados\NFe" & cNFe & "-DenegNFe.xml." & Format(CLng(strCX), "000"))
                                    End If

                                    Try
                                        If wsArqs IsNot Nothing Then
                                            ' Status 10 marks the denial. Both failure paths save
                                            ' under the -Pendente name regardless of bCancelada.
                                            wsArqs.status_arq = 10
                                            wsArqs.wscstat = strRetorno.cStat
                                            wsArqs.wsxmotivo = strRetorno.xMotivo
                                            wsArqs.WsNprot_trans = id_Ged

                                            wsArqs.check_rx = 1
                                            wsArqs.RemoverDadosChaveNormal(cNFe)

                                            System.Threading.Thread.Sleep(300)

#Disable Warning BC42016 ' Conversão de "Object" pode ser "Integer"
                                            wsArqs.id = wsArqs.RetoronaIDporChave(cNFe)
#Enable Warning BC42016 ' Conversão de "Object" pode ser "Integer"

                                            If Not CBool(wsArqs.Gravar(True)) Or wsArqs.RetoronaIDporChave(cNFe) = 0 Then
                                                CriarArquivoLog("Pendente - Erro ao tentar gravar informações no banco retaguarda [12] / csql: " & cSql, "ResolverPendentes", "clsNFCe", False, False, False)
                                                ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000"))
                                                SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-Pendente.xml." & Format(Val(strCX), "000"))
                                            End If
                                        End If
                                    Catch ex As Exception
                                        CriarArquivoLog("Denegado - Erro ao tentar gravar informações no banco retaguarda [12]: " &
                                       ex.Message & " / " & ex.StackTrace & " / csql: " & cSql, "ResolverPendentes", "clsNFCe", False, False, False)

                                        ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000"))
                                        SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-Pendente.xml." & Format(Val(strCX), "000"))
                                    End Try

                                    If objProcessarXML IsNot Nothing Then
                                        ' Processa a Resposta do WebService da SEFAZ
                                        ' Converte parametro de codigo da empresa (bug anterior ao PDV Client)
                                        vbNFCeProtocolo = Convert.ToInt64(cNFe.Substring(35, 8))
                                        objProcessarXML.Processar_NFCe(strRetXML, 4, vbNFCeProtocolo, Convert.ToInt32(clsEmp.emp_codigo), Convert.ToInt32(strCX), data_Original)
                                    End If

                                    If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                        Kill(strPath & "\" & objFile.Name)
                                    End If


                                ElseIf cStat = 526 Then
                                    ' Only bWSLinear mode copies XMLDoc into strPath\Rej526 under
                                    ' the same name; the original is deleted in both modes.
                                    ' Nothing on this path reloads XMLDoc, so it still holds the
                                    ' pending document.
                                    If bWSLinear Then
                                        ValidaPath(strPath & "\Rej526")
                                        SalvarXML(XMLDoc.InnerXml, strPath & "\Rej526\" & objFile.Name)
                                    End If

                                    If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                        Kill(strPath & "\" & objFile.Name)
                                    End If

                                Else
                                    ' Any remaining code leads to voiding the number, but only for
                                    ' a regular document. For a -CANC- file bHomologado is False,
                                    ' the block is skipped and the file is deleted right after it.
                                    Try
                                        CriarLog("Inicializando Inutilização de numeração do arquivo:  " & objFile.Name, "", "", False, False, False)

                                        If bHomologado Then
                                            If bWSLinear Then
                                                objFrmContingencias.lblInfo.Text = "NFCe pendente NÃO TRANSMITIDA! Será inutilizada..."
                                                objFrmContingencias.Refresh()
                                            End If

                                            ' Series and number are read again by version: 3.10
                                            ' takes the 6th and 7th children, 4.00 the 5th and
                                            ' 6th. Any other version keeps the earlier iSerie and
                                            ' vbNFCeInut.
                                            Select Case strVersao
                                                Case "3.10"
                                                    iSerie = XMLDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(5).InnerText
                                                    vbNFCeInut = XMLDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(6).InnerText
                                                Case "4.00"
                                                    iSerie = XMLDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(4).InnerText
                                                    vbNFCeInut = XMLDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(5).InnerText
                                            End Select

                                            Try
                                                strRetorno = New Inutilizacao.retInutNFe
                                                ' A single number is voided, with start and end both
                                                ' vbNFCeInut, for the key's two-digit year
                                                ' (characters 3–4). strRetorno is pre-set to a
                                                ' voiding reply object for wsInutNFCe to fill.
                                                wsInutNFCe(clsEmp, strRetorno, "65", iSerie.ToString, Mid(cNFe, 3, 2), vbNFCeInut, vbNFCeInut, strRetXML, "Falha na Sequencia de Numeracao",
                            strVersao)
                                            Catch ex As Exception
                                                ' If the voiding call throws, the file moves to
                                                ' ARQ_INVALIDO. The Continue For sits inside the
                                                ' file-exists test.
                                                CriarLog("Erro ao tentar inutilizar o arquivo pendente:  " & objFile.Name & " / Erro: " & ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
                                                caminhoPendente = strPath & "\ARQ_INVALIDO\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00") & "\000"
                                                ValidaPath(caminhoPendente)

                                                If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                                    FileCopy(strPath & "\" & objFile.Name, caminhoPendente & "\" & objFile.Name)
                                                    If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                                        Kill(strPath & "\" & objFile.Name)
                                                    End If
                                                    Continue For
                                                End If
                                            End Try

                                            Try
                                                ' The same two abort codes as in cancellation end
                                                ' the run. A failure reading InfInut moves the file
                                                ' to ARQ_INVALIDO instead.
                                                If strRetorno.InfInut.cstat = 656 Or strRetorno.InfInut.cstat = 108 Then
                                                    CriarArquivoLog("Identificado consumo indevido (656) ou servico paralisado (108) a tentativa de trativa de pendentes será abortada.", "", "", False, False, False)
                                                    objFrmContingencias.Close()
                                                    objFrmContingencias.Dispose()
                                                    Return False
                                                End If

                                            Catch ex As Exception
                                                CriarArquivoLog("Erro ao realizar leitura do cStat de Inutilizacao: " & ex.Message, "", "", False, False, False)
                                                caminhoPendente = strPath & "\ARQ_INVALIDO\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00") & "\000"
                                                ValidaPath(caminhoPendente)
                                                If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                                    FileCopy(strPath & "\" & objFile.Name, caminhoPendente & "\" & objFile.Name)
                                                    If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                                        Kill(strPath & "\" & objFile.Name)
                                                    End If
                                                    Continue For
                                                End If
                                            End Try

                                            CriarArquivoLog("Validando cStat = " & strRetorno.InfInut.cstat, "", "", False, False, False)

                                            ' Code 102 saves the reply under Inutilizados, named
                                            ' by the voiding protocol, and reads it back into
                                            ' xmlCancNfce, which is reused here for the voiding
                                            ' XML. The record gets status 4 and XMLNFCE_INUT. This
                                            ' save uses pathStorageWS without the bWSLinear test.
                                            If strRetorno.InfInut.cstat = 102 Then

                                                XMLDoc.LoadXml(strRetXML)

                                                SalvarXML(XMLDoc.InnerXml, pathStorageWS & "\Inutilizados\NFe" & strRetorno.InfInut.nprot & "-InutNFe.xml." & Format(CLng(strCX), "000"))
                                                xmlCancNfce = clsPlugin.ReadFileByteArray(pathStorageWS & "\Inutilizados\NFe" & strRetorno.InfInut.nprot & "-InutNFe.xml." & Format(CLng(strCX), "000"))

                                                If bWSLinear Then
                                                    objFrmContingencias.lblInfo.Text = "NFCe pendente INUTILIZADA!!!"
                                                    objFrmContingencias.Refresh()
                                                End If

                                                Try
                                                    If wsArqs IsNot Nothing Then
                                                        wsArqs.status_arq = 4
                                                        wsArqs.WsNProt_trans = strRetorno.infInut.nProt
                                                        wsArqs.wscstat = strRetorno.infInut.cStat
                                                        wsArqs.wsxmotivo = strRetorno.infInut.xMotivo
                                                        wsArqs.XMLNFCE_INUT = xmlCancNfce

                                                        wsArqs.check_rx = 1
                                                        wsArqs.RemoverDadosChaveNormal(cNFe)

                                                        System.Threading.Thread.Sleep(300)

                                                        wsArqs.id = wsArqs.RetoronaIDporChave(cNFe)

                                                        ' The id found by file name wins when the key lookup
                                                        ' returns 0 or a different id: key id 0 with name id
                                                        ' 57 gives 57.
                                                        Dim id As Integer
                                                        id = wsArqs.RetoronaIDporNomArq(objFile.Name)

                                                        If wsArqs.id = 0 Or wsArqs.id <> id Then
                                                            wsArqs.id = id
                                                        End If

                                                        If Not CBool(wsArqs.Gravar(True)) Or wsArqs.RetoronaIDporChave(cNFe) = 0 Then
                                                            CriarArquivoLog("Pendente - Erro ao tentar gravar informações no banco retaguarda [7] / csql: " & cSql, "ResolverPendentes", "clsNFCe", False, False, False)
                                                            ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000"))
                                                            If Not bCancelada Then
                                                                SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-Pendente.xml." & Format(Val(strCX), "000"))
                                                            Else
                                                                SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-CANC-Pendente.xml." & Format(Val(strCX), "000"))

                                                            End If
                                                        End If

                                                    End If
                                                Catch ex As Exception
                                                    CriarArquivoLog("Erro ao atualizar arquivo de Inutilizacao: " &
                                                     ex.Message & " / " & ex.StackTrace, "", "", False, False, False)

                                                    caminhoPendente = strPath & "\ARQ_INVALIDO\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00") & "\000"
                                                    ValidaPath(caminhoPendente)
                                                    If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                                        FileCopy(strPath & "\" & objFile.Name, caminhoPendente & "\" & objFile.Name)
                                                        If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                                            Kill(strPath & "\" & objFile.Name)
                                                        End If
                                                    End If

                                                    CriarArquivoLog("Pendente - Erro ao tentar gravar informações no banco retaguarda [7]: " &
                                                     ex.Message & " / " & ex.StackTrace & " / csql: " & cSql, "ResolverPendentes", "clsNFCe", False, False, False)
                                                    ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000"))
                                                    If Not bCancelada Then
                                                        SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-Pendente.xml." & Format(Val(strCX), "000"))
                                                    Else
                                                        SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-CANC-Pendente.xml." & Format(Val(strCX), "000"))
                                                    End If

                                                    Continue For
                                                End Try

                                                ' ProcessarInutilizacao receives the whole reply
                                                ' object rather than its XML text.
                                                If objProcessarXML IsNot Nothing Then
                                                    ' Processa a Resposta do WebService da SEFAZ
                                                    ' Converte parametro de codigo da empresa (bug anterior ao PDV Client)
                                                    vbNFCeProtocolo = Convert.ToInt64(cNFe.Substring(35, 8))
                                                    objProcessarXML.ProcessarInutilizacao(strRetorno, Convert.ToInt32(clsEmp.emp_codigo), Convert.ToInt32(strCX), vbNFCeProtocolo)
                                                End If

                                                Try
                                                    If objRenneTra IsNot Nothing Then
                                                        objRenneTra.GED_ProcessarEnvio(
            "NFe" & strRetorno.InfInut.nprot & "-InutNFe.xml." & Format(CLng(strCX), "000"),
            strRetXML,
            iFilial,
            idGEDArq
            )

                                                    End If
                                                Catch ex As Exception
                                                    CriarArquivoLog("Erro ao atualizar idGED [2]: " & ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
                                                End Try

                                            End If

                                            ' These four codes are turned into a success reply.
                                            ' cStat becomes 102 with a fixed xMotivo; state, year,
                                            ' CNPJ, model, series and range are filled from the
                                            ' company and key; the whole object is serialized into
                                            ' strRetXML. nProt keeps the returned value, and the
                                            ' record is written as status 4, as for a direct 102.
                                            If strRetorno.InfInut.cstat = 563 Or strRetorno.InfInut.cstat = 206 Or strRetorno.InfInut.cstat = 256 Or strRetorno.InfInut.cstat = 241 Then
                                                Try
                                                    strRetorno.InfInut.cstat = 102
                                                    strRetorno.InfInut.xMotivo = "Inutilização de Número homologado"
                                                    strRetorno.InfInut.cUF = clsEmp.UF_IBGE
                                                    strRetorno.InfInut.ano = Mid(cNFe, 3, 2)
                                                    strRetorno.InfInut.cnpj = clsEmp.cnpj
                                                    strRetorno.InfInut.[mod] = "65"
                                                    strRetorno.InfInut.Serie = iSerie.ToString
                                                    strRetorno.InfInut.nNFIni = vbNFCeInut
                                                    strRetorno.InfInut.nNFFin = vbNFCeInut

                                                    strRetXML = Me.objXmlToStrXml(strRetorno)

                                                    If wsArqs IsNot Nothing Then
                                                    wsArqs.check_rx = 1
                                                    wsArqs.status_arq = 4
                                                    wsArqs.WsNProt_trans = strRetorno.infInut.nProt
                                                    wsArqs.wscstat = strRetorno.infInut.cStat
                                                    wsArqs.wsxmotivo = strRetorno.infInut.xMotivo

                                                    wsArqs.RemoverDadosChaveNormal(cNFe)

                                                    System.Threading.Thread.Sleep(300)

                                                    wsArqs.id = wsArqs.RetoronaIDporChave(cNFe)

                                                    If Not CBool(wsArqs.Gravar(True)) Or wsArqs.RetoronaIDporChave(cNFe) = 0 Then
                                                        CriarArquivoLog("Pendente - Erro ao tentar gravar informações no banco retaguarda [8] / csql: " & cSql, "ResolverPendentes", "clsNFCe", False, False, False)
                                                        ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000"))
                                                        If Not bCancelada Then
                                                            SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-Pendente.xml." & Format(Val(strCX), "000"))
                                                        Else
                                                            SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-CANC-Pendente.xml." & Format(Val(strCX), "000"))
                                                        End If
                                                    End If
                                                    End If
                                                Catch ex As Exception
                                                    CriarArquivoLog("Erro ao processar cStat 563 " & objFile.Name & " em " & caminhoPendente & " Erro: " & ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
                                                    caminhoPendente = strPath & "\ARQ_INVALIDO\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00") & "\000"
                                                    ValidaPath(caminhoPendente)
                                                    If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                                        FileCopy(strPath & "\" & objFile.Name, caminhoPendente & "\" & objFile.Name)
                                                        If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                                            Kill(strPath & "\" & objFile.Name)
                                                        End If
                                                    End If
                                                    CriarArquivoLog("Pendente - Erro ao tentar gravar informações no banco retaguarda [8]: " &
                                                     ex.Message & " / " & ex.StackTrace & " / csql: " & cSql, "ResolverPendentes", "clsNFCe", False, False, False)
                                                    ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000"))
                                                    If Not bCancelada Then
                                                        SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-Pendente.xml." & Format(Val(strCX), "000"))
                                                    Else
                                                        SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-CANC-Pendente.xml." & Format(Val(strCX), "000"))
                                                    End If
                                                    Continue For
                                                End Try
                                            End If

                                            ' After the rewrite cStat is 102, so direct and
                                            ' rewritten successes both reach this block, which
                                            ' calls Processar_NFCe with mode 1. The reply is saved
                                            ' to Inutilizados again; for a direct 102 this writes
                                            ' the same file name as before.
                                            If strRetorno.InfInut.cstat = 102 Or strRetorno.InfInut.cstat = 206 Or strRetorno.InfInut.cstat = 256 Or strRetorno.InfInut.cstat = 241 Or strRetorno.InfInut.cstat = 563 Then
                                                If objProcessarXML IsNot Nothing Then
                                                    vbNFCeProtocolo = Convert.ToInt64(cNFe.Substring(35, 8))
                                                    ' Processa a Resposta do WebService da SEFAZ
                                                    objProcessarXML.Processar_NFCe(strRetXML, 1, vbNFCeProtocolo, Convert.ToInt32(clsEmp.emp_codigo), Convert.ToInt32(strCX), data_Original)
                                                End If

                                                XMLDoc.LoadXml(strRetXML)

                                                Try

                                                    SalvarXML(XMLDoc.InnerXml, pathStorageWS & "\Inutilizados\NFe" & strRetorno.InfInut.nprot & "-InutNFe.xml." & Format(CLng(strCX), "000"))

                                                Catch ex As Exception
                                                    CriarArquivoLog("Erro ao salvar arquivo de Inutilizacao: " &
                                                     ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
                                                    caminhoPendente = strPath & "\ARQ_INVALIDO\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00") & "\000"
                                                    ValidaPath(caminhoPendente)
                                                    If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                                        FileCopy(strPath & "\" & objFile.Name, caminhoPendente & "\" & objFile.Name)
                                                        If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                                            Kill(strPath & "\" & objFile.Name)
                                                        End If
                                                        Continue For
                                                    End If
                                                End Try
                                            Else
                                                ' Any other voiding code sets the record status from
                                                ' RetornaCodStatus, saves the record and copies the
                                                ' file to Rejeicao_inut\MM-yyyy\Dia-dd\<cStat>.
                                                ' There is no wsArqs check here, so a Nothing wsArqs
                                                ' raises and the outer catch moves the file to
                                                ' ARQ_INVALIDO.
                                                Try
                                                    Dim iStatus As Integer = RetornaCodStatus(CInt(Val(Trim(strRetorno.infInut.cStat))))
                                                    wsArqs.status_arq = iStatus
                                                    wsArqs.WsNProt_trans = strRetorno.infInut.nProt
                                                    wsArqs.wscstat = strRetorno.infInut.cStat
                                                    wsArqs.wsxmotivo = strRetorno.infInut.xMotivo

                                                    wsArqs.RemoverDadosChaveNormal(cNFe)

                                                    System.Threading.Thread.Sleep(300)

                                                    wsArqs.id = wsArqs.RetoronaIDporChave(cNFe)

                                                    wsArqs.Id = wsArqs.id

                                                    If Not CBool(wsArqs.Gravar(True)) Or wsArqs.RetoronaIDporChave(cNFe) = 0 Then
                                                        CriarArquivoLog("Pendente - Erro ao tentar gravar informações no banco retaguarda [9] / csql: " & cSql, "ResolverPendentes", "clsNFCe", False, False, False)
                                                        ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000"))
                                                        If Not bCancelada Then
                                                            SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-Pendente.xml." & Format(Val(strCX), "000"))
                                                        Else
                                                            SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-CANC-Pendente.xml." & Format(Val(strCX), "000"))
                                                        End If
                                                    End If

                                                    Try
                                                        caminhoPendente = strPath & "\Rejeicao_inut\" & Format(data_Original, "MM-yyyy") & "\Dia-" & Format(data_Original, "dd") & "\" & strRetorno.InfInut.cstat
                                                        ValidaPath(caminhoPendente)
                                                        FileCopy(strPath & "\" & objFile.Name, caminhoPendente & "\" & objFile.Name)
                                                    Catch ex As Exception
                                                        CriarArquivoLog("Erro ao copiar para pasta Rejeicao_inut: " &
                                                        ex.Message & " / " & ex.StackTrace, "", "", False, False, False)

                                                        caminhoPendente = strPath & "\ARQ_INVALIDO\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00") & "\000"
                                                        ValidaPath(caminhoPendente)
                                                        If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                                            FileCopy(strPath & "\" & objFile.Name, caminhoPendente & "\" & objFile.Name)
                                                            Kill(strPath & "\" & objFile.Name)
                                                        End If
                                                        CriarArquivoLog("Pendente - Erro ao tentar gravar informações no banco retaguarda [9]: " &
                                                        ex.Message & " / " & ex.StackTrace & " / csql: " & cSql, "ResolverPendentes", "clsNFCe", False, False, False)
                                                        ValidaPath(AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000"))
                                                        If Not bCancelada Then
                                                            SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-Pendente.xml." & Format(Val(strCX), "000"))
                                                        Else
                                                            SalvarXML(strRetXML, AppPath & "\NFCe\PendenteProcessamento\LJ" & Format(iFilial, "000") & "\NFe" & cNFe & "-CANC-Pendente.xml." & Format(Val(strCX), "000"))
                                                        End If
                                                        Continue For
                                                    End Try
                                                Catch ex As Exception
                                                    CriarArquivoLog("Erro ao atualizar arquivo de Inutilizacao: " &
                                                     ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
                                                    caminhoPendente = strPath & "\ARQ_INVALIDO\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00") & "\000"
                                                    ValidaPath(caminhoPendente)

                                                    If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                                        FileCopy(strPath & "\" & objFile.Name, caminhoPendente & "\" & objFile.Name)
                                                        Kill(strPath & "\" & objFile.Name)
                                                        Continue For
                                                    End If
                                                End Try
                                            End If

                                            ' The voiding result is recorded, so the pending
                                            ' original is removed.
                                            If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                                Kill(strPath & "\" & objFile.Name)
                                            End If
                                        End If

                                    Catch ex As Exception
                                        CriarArquivoLog("Erro na rotina de inutilização de arquivos pendentes. Erro: " & ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
                                        caminhoPendente = strPath & "\ARQ_INVALIDO\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00") & "\000"
                                        ValidaPath(caminhoPendente)
                                        If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                            FileCopy(strPath & "\" & objFile.Name, caminhoPendente & "\" & objFile.Name)
                                            Kill(strPath & "\" & objFile.Name)
                                            Continue For
                                        End If
                                    End Try

                                    ' Also reached when the voiding block was skipped for a
                                    ' non-regular document, so such a file is deleted here too.
                                    If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                                        Kill(strPath & "\" & objFile.Name)
                                    End If

                                End If

                            End If

                        End If

                    End If

                Catch ex As Exception
                    ' Errors not handled deeper are logged here and the file is moved to
                    ' ARQ_INVALIDO\MM-yyyy\Dia-dd\000 before the loop continues.
                    CriarArquivoLog("Erro ao processar arquivo Pendente: " &
                        ex.Message & " / " & ex.StackTrace, "", "", False, False, False)

                    caminhoPendente = strPath & "\ARQ_INVALIDO\" & Format(Date.Now.Date, "MM-yyyy") & "\Dia-" & Format(Date.Now.Day, "00") & "\000"
                    ValidaPath(caminhoPendente)
                    If Dir(strPath & "\" & objFile.Name, vbNormal) <> "" Then
                        FileCopy(strPath & "\" & objFile.Name, caminhoPendente & "\" & objFile.Name)
                        Kill(strPath & "\" & objFile.Name)
                    End If
                End Try
            Next

            ' The normal end returns True even when individual files failed, were moved aside or
            ' were left in strPath.
            objFrmContingencias.Close()
            objFrmContingencias.Dispose()
            Return True
        Catch ex As Exception
            ' Only errors outside the per-file Try reach here, such as GetFiles on a missing
            ' folder. Unlike the per-file logs, this log call passes True as its fifth argument.
            objFrmContingencias.Close()
            objFrmContingencias.Dispose()
            CriarArquivoLog("Erro ResolverPendentes: " &
                ex.Message & " / " & ex.StackTrace, "", "", False, True, False)

            Return False
        End Try

    End Function

End Class
