Imports System.Xml

Partial Public Class clsNFCe
    Function ResolverPendentesChave(data As Dictionary(Of String, String), clsEmp As Object, Optional wsArqs As Object = Nothing, Optional bWSLinear As Boolean = False, Optional ByRef objRetorno As Object = Nothing, Optional pathStorageWS As String = "", Optional objProcessarXML As Object = Nothing, Optional sCaminhoRX As String = "", Optional objRenneTra As Object = Nothing, Optional bCancPend As Boolean = False) As Boolean

        Try

            Dim objDocXML As New XmlDocument
            Dim strMotivo As String = ""
            Dim strXMLRetorno As String
            Dim retTX As Boolean = False
            Dim strRetorno As Integer = 0
            Dim strNFeChave As String
            Dim idGED As Double
            Dim strVersao As String = "4.00"
            Dim bInutilizar As Boolean = False
            Dim XmlProt As New XmlDocument

            Dim strNPROT As String = ""
            Dim strCodStatus As Integer
            Dim strXMLImgNFeTX As String
            Dim nVezes As Integer = 0
            Dim objTpEnv As Object = Nothing
            Dim strChaveNFCNov As String
            Dim strCX As String
            Dim strSERIE As Integer = 0
            Dim intNumNFCe As Long = 0
            Dim TipoConsulta As Integer = 1
            Dim dhRecbto As Date
            Dim nNumNFEVal As Long = 0
            Dim strImgXML As String

            Dim objArqPendente As Object
            Dim objArquivo As Object
            Dim objRejeicao As Object
            Dim objMotivoRej As Object

            Dim strEmpresa As Integer

            Dim objDadosRej As New DadosRej

            Dim objPlugin As New clsPlugin

            strCX = data("caixa")
            strSERIE = Convert.ToInt32(data("serie"))
            intNumNFCe = Convert.ToInt64(data("NumNFCe"))
            TipoConsulta = Convert.ToInt32(data("tipoconsulta"))
            strChaveNFCNov = data("chaveNFCe")


            nNumNFEVal = Convert.ToInt32(strChaveNFCNov.Substring(35, 8))

            CriarLog("Resolver Pendencia Por chave de acesso", "", "", True, False, False)

            While True
                bInutilizar = True
                Dim objRetProt As Object = New LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe.retConsSitNFe
                Dim objRetEvento As Object = New LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.infEventoEnv
                CriarArquivoLog("Iniciando resolução da chave pendente via VelleTo.DLL", "", "", False, False, False)
                CriarArquivoLog("Chave a ser processada: " & strChaveNFCNov, "", "", False, False, False)
                CriarArquivoLog("strCX: " & strCX, "", "", False, False, False)

                strEmpresa = clsEmp.emp_codigo

                objRetProt = Nothing
                If wsArqs IsNot Nothing Then

                    wsArqs.CriarTabelaWsLinear(CDate("01/" & strChaveNFCNov.Substring(4, 2) & "/" & strChaveNFCNov.Substring(2, 2)))
                    CriarArquivoLog("Iniciando consulta de chave..wsConsultaChave", "", "", False, False, False)
                    retTX = wsConsultaChave(clsEmp, objRetProt, clsEmp.UF, strChaveNFCNov, 65, strXMLRetorno, strVersao)

                ElseIf TipoConsulta = 2 Then
                    CriarArquivoLog("Iniciando consulta de chave..ConsultarChaveNFCeWSLinear", "", "", False, False, False)

                    retTX = ConsultarChaveNFCeWSLinear(clsEmp, objRetProt, strChaveNFCNov, strEmpresa, strCX, strXMLRetorno, strVersao)

                Else
                    CriarArquivoLog("Iniciando consulta de chave..wsConsultaChave2", "", "", False, False, False)

                    retTX = wsConsultaChave(clsEmp, objRetProt, clsEmp.UF, strChaveNFCNov, 65, strXMLRetorno, strVersao)

                End If

                CriarArquivoLog("Retorno Consulta de Chave retTX = " & retTX, "", "", False, False, False)

                If retTX Then


                    pathStorageWS = mdlGeral.AppPath & "\NFCe\" & Format(DateTime.Now.Date, "MM-yyyy") & "\Dia-" & Format(DateTime.Now.Date, "dd") & "\Filial-" & Format(strEmpresa, "00")

                    ValidaPath(pathStorageWS & "\Cancelamentos")
                    ValidaPath(pathStorageWS & "\Inutilizados")
                    ValidaPath(pathStorageWS & "\Denegados")

                    System.Threading.Thread.Sleep(1000)
                    ValidaRetornoWS(strVersao, clsEmp, objRetProt, strRetorno, strMotivo)

                    CriarArquivoLog("Retorno Consulta Sefaz estadual => StrRetorno.cStat: " & strRetorno & " - " & strMotivo & vbNewLine & " => retXml: " & strXMLRetorno & vbNewLine, "", "", False, False, False)

                    If strRetorno = 100 Or strRetorno = 150 Then

                        strXMLRetorno = Replace(strXMLRetorno, "<?xml version=""1.0"" encoding=""utf-8""?>", "")

                        strNPROT = objRetProt.protNFe.infProt.nProt

                        Try
                            XmlProt.LoadXml(strXMLRetorno)
                            dhRecbto = Convert.ToDateTime(CDate(XmlProt.GetElementsByTagName("dhRecbto").Item(0).ChildNodes(0).InnerText))

                            If dhRecbto.ToString("yyyy-MM-dd") = DateTime.Now.ToString("yyyy-MM-dd") _
                               And CDate(XmlProt.GetElementsByTagName("dhRecbto").Item(0).ChildNodes(0).InnerText) > Date.Now Then

                                dhRecbto = XmlProt.GetElementsByTagName("dhRecbto").Item(0).ChildNodes(0).InnerText
                                dhRecbto = dhRecbto.AddSeconds(30)

                                strNFeChave = dhRecbto.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'sszzz")
                            Else
                                strNFeChave = ""
                            End If

                        Catch ex As Exception
                            strNFeChave = ""
                        End Try

                        Dim nSerieConsulta As Integer
                        Dim chaveConsulta As String = ""

                        Dim nNumero As Integer


                        If bWSLinear Then
                            nSerieConsulta = Convert.ToInt32(strChaveNFCNov.Substring(0, 2))

                            chaveConsulta = GerarChaveNFe(nSerieConsulta, clsEmp.cnpj, 65, strSERIE, intNumNFCe + 1, 9, nNumNFEVal, nNumero, DateTime.Now.Day.ToString("00") & "/" & strChaveNFCNov.Substring(4, 2) & "/" & strChaveNFCNov.Substring(2, 2))

                            CriarLog("Chave para cancelamento por substituição: " & chaveConsulta, "", "", False, False, False)

                            objArqPendente = wsArqs.LocalizarChaveNFCe(chaveConsulta)

                        End If

                        If objArqPendente IsNot Nothing Then
                            If objArqPendente.WsCstat <> 100 And objArqPendente.WsCstat <> 150 And objArqPendente.WsCstat <> 135 _
                                        And objArqPendente.tipo_arq <> 2 And bCancPend = False Then
                                chaveConsulta = ""
                            End If
                        Else
                            chaveConsulta = ""
                        End If
                        CriarArquivoLog("Iniciando Cancelamento de NFCe...", "", "", False, False, False)

                        objRetEvento = Nothing

                        'Cancela a Nota via Programa
                        wsCancementoNFCe(strChaveNFCNov, objRetProt.protNFe.infProt.nProt, objRetProt, clsEmp.uf, "65", clsEmp, strXMLRetorno, strXMLImgNFeTX, objRetEvento, strVersao, chaveConsulta, strNFeChave)

                        CriarArquivoLog("Cancelamento de NFCe strRetorno.cstat = " & objRetProt.cstat, "", "", False, False, False)

                        If objRetProt.cstat = 128 Or objRetProt.cStat = 218 Then

                            If wsArqs IsNot Nothing Then

                                cSql = "update wslinear" & Mid(strChaveNFCNov, 5, 2) & Mid(strChaveNFCNov, 3, 2) & "_arqs set "
                                cSql += "WsNprot_canc ='" & objRetEvento.nProt & "', "
                                If objRetEvento.cstat = 135 Or objRetEvento.cstat = 218 Then
                                    cSql += "status_arq = 2 "
                                Else
                                    cSql += "status_arq = 5 "
                                End If
                                cSql += ", wscstat = " & objRetEvento.cStat & ",wsxmotivo ='" & objRetEvento.xMotivo & "'"

                                cSql = cSql & " where chaveNFe = '" & strChaveNFCNov & "'"

                                wsArqs.ExecutaQuery(cSql)

                            End If

                            If objRetEvento.cstat = 135 Then

                                objDocXML.LoadXml(strXMLRetorno)
                                If bWSLinear And Not pathStorageWS.Trim = "" Then
                                    SalvarXML(objDocXML.InnerXml, pathStorageWS & "\Cancelamentos\NFe" & strChaveNFCNov & "-CancNFe.xml." & Format(CLng(strCX), "000"))

                                    strImgXML = clsPlugin.ReadFileByteArray(pathStorageWS & "\Cancelamentos\NFe" & strChaveNFCNov & "-CancNFe.xml." & Format(CLng(strCX), "000"))

                                    cSql = "update wslinear" & Mid(strChaveNFCNov, 5, 2) & Mid(strChaveNFCNov, 3, 2) & "_arqs set "
                                    cSql += "XMLNFCE_CANC ='" & strImgXML & "' "

                                    cSql = cSql & " where chaveNFe = '" & strChaveNFCNov & "'"

                                    wsArqs.ExecutaQuery(cSql)

                                End If

                                If objProcessarXML IsNot Nothing Then
                                    Dim nNfeProc As Long

                                    nNfeProc = Convert.ToInt64(strChaveNFCNov.Substring(35, 8))

                                    Call objProcessarXML.Processar_NFCe(strXMLRetorno, 2, nNfeProc, Convert.ToInt32(clsEmp.emp_codigo), Convert.ToInt32(strCX), "")
                                End If

                            ElseIf objRetEvento.cstat = 501 Then

                                If wsArqs IsNot Nothing Then
                                    cSql = "update wslinear" & Mid(strChaveNFCNov, 5, 2) & Mid(strChaveNFCNov, 3, 2) & "_arqs set "
                                    cSql += "WsNprot_trans ='" & strNPROT & "', "
                                    cSql += "status_arq = 1, wscstat = " & strRetorno & ",wsxmotivo ='" & strMotivo & "'"
                                    cSql = cSql & " where chaveNFe = '" & strChaveNFCNov & "'"
                                    wsArqs.ExecutaQuery(cSql)
                                End If

                                If objProcessarXML IsNot Nothing Then
                                    Dim nNfeProc As Long

                                    nNfeProc = Convert.ToInt64(strChaveNFCNov.Substring(35, 8))
                                    Call objProcessarXML.Processar_NFCe(strXMLRetorno, 0, nNfeProc, Convert.ToInt32(clsEmp.emp_codigo), Convert.ToInt32(strCX), "")
                                End If

                            End If

                            Try

                                If wsArqs IsNot Nothing Then

                                    If objRenneTra IsNot Nothing AndAlso (objRetEvento.cstat = 135 Or objRetEvento.cstat = 218) Then

                                        Call objRenneTra.GED_ProcessarEnvio("NFe" & strChaveNFCNov & "-CancNFe.xml." & Format(CLng(strCX), "000"), strXMLRetorno, strEmpresa, objTpEnv)
                                    End If
                                End If

                            Catch ex As Exception
                                CriarArquivoLog("Chave " & strChaveNFCNov & " falha ao atualizar idGED " & idGED, "clsNFCe", "ResolverPendentesChave", False, False, False)
                            End Try

                        End If

                        Exit While

                    ElseIf objRetProt.cstat = 501 Then

                        If wsArqs IsNot Nothing Then
                            cSql = "update wslinear" & Mid(strChaveNFCNov, 5, 2) & Mid(strChaveNFCNov, 3, 2) & "_arqs set "
                            cSql += "WsNprot_trans ='" & strNPROT & "', "
                            cSql += "status_arq = 1, wscstat = " & strRetorno & ",wsxmotivo ='" & strMotivo & "'"
                            cSql = cSql & " where chaveNFe = '" & strChaveNFCNov & "'"
                            wsArqs.ExecutaQuery(cSql)
                        End If

                        If objProcessarXML IsNot Nothing Then
                            Dim nNfeProc As Long

                            nNfeProc = Convert.ToInt64(strChaveNFCNov.Substring(35, 8))
                            Call objProcessarXML.Processar_NFCe(strXMLRetorno, 0, nNfeProc, Convert.ToInt32(clsEmp.emp_codigo), Convert.ToInt32(strCX), "")
                        End If

                        Exit While

                    ElseIf strRetorno = 101 Then
                        objDocXML.LoadXml(strXMLRetorno)
                        If bWSLinear And Not pathStorageWS.Trim = "" Then SalvarXML(objDocXML.InnerXml, pathStorageWS & "\Cancelamentos\NFe" & strChaveNFCNov & "-CancNFe.xml." & Format(CLng(strCX), "000"))

                        If wsArqs IsNot Nothing Then

                            cSql = "update wslinear" & Mid(strChaveNFCNov, 5, 2) & Mid(strChaveNFCNov, 3, 2) & "_arqs set "
                            cSql += "WsNprot_canc ='" & objRetProt.procEventoNFe.item(0).evento.infEvento.detEvento.nProt & "', "
                            cSql += "status_arq = 2, wscstat = " & objRetProt.cStat & ",wsxmotivo ='" & objRetProt.xMotivo & "', check_rx = 1 "
                            cSql = cSql & "where chaveNFe = '" & strChaveNFCNov & "'"
                            wsArqs.ExecutaQuery(cSql)

                        End If

                        If objProcessarXML IsNot Nothing Then
                            Dim nNfeProc As Long

                            nNfeProc = Convert.ToInt64(strChaveNFCNov.Substring(35, 8))

                            Call objProcessarXML.Processar_NFCe(strXMLRetorno, 2, nNfeProc, Convert.ToInt32(clsEmp.emp_codigo), Convert.ToInt32(strCX), "")
                        End If

                        Exit While

                    ElseIf strRetorno = 217 Then

                        objRetProt = New LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.retInutNFe
                        wsInutNFCe(clsEmp, objRetProt, "65", strSERIE.ToString(), Mid(strChaveNFCNov, 3, 2), CStr(intNumNFCe), CStr(intNumNFCe), strXMLRetorno, "Falha na Sequencia de Numeracao", strVersao)

                        If wsArqs IsNot Nothing Then

                            If objRetProt.InfInut.cstat = 102 Then
                                cSql = "update wslinear" & Mid(strChaveNFCNov, 5, 2) & Mid(strChaveNFCNov, 3, 2) & "_arqs Set "
                                cSql += "WsNProt_trans = '" & objRetProt.infInut.nProt & "', "
                                cSql += "status_arq = 4, wscstat = " & objRetProt.infInut.cStat & ",wsxmotivo ='" & objRetProt.infInut.xMotivo & "'"
                                cSql = cSql & " where chaveNFe = '" & strChaveNFCNov & "'"
                                wsArqs.ExecutaQuery(cSql)
                            End If

                            If objRetProt.InfInut.cstat = 563 Or objRetProt.InfInut.cstat = 206 Or objRetProt.InfInut.cstat = 256 Or objRetProt.InfInut.cstat = 241 Then
                                objRetProt.InfInut.cstat = 102
                                objRetProt.InfInut.xMotivo = "Inutilização de Número homologado"
                                objRetProt.InfInut.cUF = clsEmp.UF_IBGE
                                objRetProt.InfInut.ano = Mid(strChaveNFCNov, 3, 2)
                                objRetProt.InfInut.cnpj = clsEmp.cnpj
                                objRetProt.InfInut.[mod] = "65"
                                objRetProt.InfInut.Serie = strSERIE.ToString()
                                objRetProt.InfInut.nNFIni = intNumNFCe
                                objRetProt.InfInut.nNFFin = intNumNFCe

                                strXMLRetorno = objXmlToStrXml(objRetProt)

                                cSql = "update wslinear" & Mid(strChaveNFCNov, 5, 2) & Mid(strChaveNFCNov, 3, 2) & "_arqs Set "
                                cSql += "WsNProt_trans = '" & objRetProt.infInut.nProt & "', "
                                cSql += "status_arq = 4, wscstat = " & objRetProt.infInut.cStat & ",wsxmotivo ='Inutilização de Número homologado' "
                                cSql = cSql & "where chaveNFe = '" & strChaveNFCNov & "'"
                                wsArqs.ExecutaQuery(cSql)
                            End If

                            If objRetProt.InfInut.cstat = 102 Or objRetProt.InfInut.cstat = 206 Or objRetProt.InfInut.cstat = 256 Or objRetProt.InfInut.cstat = 241 Or objRetProt.InfInut.cstat = 563 Then

                                objDocXML.LoadXml(strXMLRetorno)

                                Try
                                    SalvarXML(objDocXML.InnerXml, pathStorageWS & "\Inutilizados\NFe" & objRetProt.InfInut.nprot & "-InutNFe.xml." & Format(CLng(strCX), "000"))

                                    strImgXML = clsPlugin.ReadFileByteArray(pathStorageWS & "\Inutilizados\NFe" & objRetProt.InfInut.nprot & "-InutNFe.xml." & Format(CLng(strCX), "000"))

                                    cSql = "update wslinear" & Mid(strChaveNFCNov, 5, 2) & Mid(strChaveNFCNov, 3, 2) & "_arqs set "
                                    cSql = cSql & "XMLNFCE_INUT ='" & strImgXML & "', check_rx = 1 "
                                    cSql = cSql & "where chaveNFe = '" & strChaveNFCNov & "'"
                                    wsArqs.ExecutaQuery(cSql)

                                Catch ex As Exception
                                    CriarArquivoLog("Erro ao salvar arquivo de Inutilizacao: " & ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
                                End Try

                                If objProcessarXML IsNot Nothing Then
                                    Dim nNfeProc As Long

                                    nNfeProc = Convert.ToInt64(strChaveNFCNov.Substring(35, 8))
                                    Call objProcessarXML.Processar_NFCe(strXMLRetorno, 1, nNfeProc, Convert.ToInt32(clsEmp.emp_codigo), Convert.ToInt32(strCX), "")
                                End If

                                If objRenneTra IsNot Nothing Then
                                    Call objRenneTra.GED_ProcessarEnvio("NFe" & objRetProt.infInut.nProt & "-InutNFe.xml." & Format(CLng(strCX), "000"), strXMLRetorno, strEmpresa, objTpEnv)
                                End If

                            Else

                                Try
                                    Integer.TryParse(Val(Trim(objRetProt.infInut.cStat)), strRetorno)
                                    strCodStatus = RetornaCodStatus(strRetorno)

                                    cSql = "update wslinear" & Mid(strChaveNFCNov, 5, 2) & Mid(strChaveNFCNov, 3, 2) & "_arqs Set "
                                    cSql += "WsNProt_trans = '" & objRetProt.infInut.nProt & "', "
                                    cSql += "status_arq = " & strCodStatus & ", wscstat = " & strRetorno & ",wsxmotivo ='" & objRetProt.infInut.xMotivo & "'"
                                    cSql = cSql & " where chaveNFe = '" & strChaveNFCNov & "'"
                                    wsArqs.ExecutaQuery(cSql)

                                Catch ex As Exception
                                    CriarLog("Falha ao atualizar status:  " & strChaveNFCNov & " erro: " & ex.Message & " / " & ex.StackTrace, "clsNFCe", "ResolverPendentesChave", False, False, False)
                                End Try

                            End If

                        End If

                        objRetorno = objRetProt
                        Exit While

                    ElseIf strRetorno = 613 And nVezes < 2 Then

                        'VERIFICAR SE A NF AINDA NÃO FOI TRANSMITIDA, ESTÁ GERAL 613 INDUZINDO O ENTENDIMETO QUE JA FOI TRANSMITIDA

                        If IsNumeric(Mid(strMotivo, 91, 44)) Then
                            strChaveNFCNov = Mid(strMotivo, 91, 44)
                        Else
                            strChaveNFCNov = Mid(strChaveNFCNov, 1, 34) & "9" & Mid(strChaveNFCNov, 36, 8)
                        End If

                        strChaveNFCNov = Mid(strChaveNFCNov, 1, 43) & Calcula_DV(Mid(strChaveNFCNov, 1, 43))
                        nVezes += 1

                    ElseIf strRetorno = 110 Or strRetorno = 205 Or strRetorno = 301 Or strRetorno = 302 Or strRetorno = 303 Or strRetorno = 305 Or strRetorno = 358 Then

                        If wsArqs IsNot Nothing Then
                            cSql = "update wslinear" & Mid(strChaveNFCNov, 5, 2) & Mid(strChaveNFCNov, 3, 2) & "_arqs set "
                            cSql += "status_arq = 10, wscstat = " & objRetProt.cStat & ",wsxmotivo ='" & objRetProt.xMotivo & "', check_rx = 1 "
                            cSql = cSql & "where chaveNFe = '" & strChaveNFCNov & "'"
                            wsArqs.ExecutaQuery(cSql)
                        End If

                        If objProcessarXML IsNot Nothing Then
                            Dim nNfeProc As Long

                            nNfeProc = Convert.ToInt64(strChaveNFCNov.Substring(35, 8))
                            Call objProcessarXML.Processar_NFCe(strXMLRetorno, 4, nNfeProc, Convert.ToInt32(clsEmp.emp_codigo), Convert.ToInt32(strCX), "")
                        End If

                        Exit While

                    Else

                        Try

                            CriarLog("Inicializando Inutilização de numeração da chave:  " & strChaveNFCNov, "", "", False, False, False)
                            If bInutilizar Then

                                Try

                                    objRetProt = New LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.retInutNFe
                                    wsInutNFCe(clsEmp, objRetProt, "65", strSERIE.ToString(), Mid(strChaveNFCNov, 3, 2), CStr(intNumNFCe), CStr(intNumNFCe), strXMLRetorno, "Falha na Sequencia de Numeracao", strVersao)

                                Catch ex As Exception
                                    CriarLog("Erro ao tentar inutilizar o arquivo pendente:  " & strChaveNFCNov & " / Erro: " & ex.Message & " / " & ex.StackTrace, "", "", False, False, False)

                                End Try

                                Try

                                    If objRetProt.InfInut.cstat = 656 Or objRetProt.InfInut.cstat = 108 Then
                                        CriarArquivoLog("Identificado consumo indevido (656) ou paralisado temporariamente (108) a tentativa de trativa de pendentes será abortada.", "", "", False, False, False)
                                        ResolverPendentesChave = False
                                        Exit Function
                                    End If

                                Catch ex As Exception
                                    CriarArquivoLog("Erro ao realizar leitura do cStat de Inutilizacao: " & ex.Message, "", "", False, False, False)
                                End Try

                                CriarArquivoLog("Validando cStat = " & objRetProt.InfInut.cstat, "", "", False, False, False)

                                If objRetProt.InfInut.cstat = 102 Then

                                    objDocXML.LoadXml(strXMLRetorno)
                                    SalvarXML(objDocXML.InnerXml, pathStorageWS & "\Inutilizados\NFe" & objRetProt.InfInut.nprot & "-InutNFe.xml." & Format(CLng(strCX), "000"))

                                    Try

                                        cSql = "update wslinear" & Mid(strChaveNFCNov, 5, 2) & Mid(strChaveNFCNov, 3, 2) & "_arqs Set "
                                        cSql += "WsNProt_trans = '" & objRetProt.infInut.nProt & "', "
                                        cSql += "status_arq = 4, "
                                        cSql += "wscstat = " & objRetProt.infInut.cStat & ",wsxmotivo ='" & objRetProt.infInut.xMotivo & "', check_rx = 1 "
                                        cSql = cSql & "where chaveNFe = '" & strChaveNFCNov & "'"
                                        wsArqs.ExecutaQuery(cSql)

                                    Catch ex As Exception
                                        CriarArquivoLog("Erro ao processar cStat 102 " & strChaveNFCNov & " em " & objArquivo & " Erro: " & ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
                                    End Try

                                    If wsArqs IsNot Nothing Then
                                    strImgXML = clsPlugin.ReadFileByteArray(pathStorageWS & "\Inutilizados\NFe" & objRetProt.InfInut.nprot & "-InutNFe.xml." & Format(CLng(strCX), "000"))

                                    cSql = "update wslinear" & Mid(strChaveNFCNov, 5, 2) & Mid(strChaveNFCNov, 3, 2) & "_arqs set "
                                    cSql += "XMLNFCE_INUT ='" & strImgXML & "' "
                                    cSql = cSql & " where chaveNFe = '" & strChaveNFCNov & "'"
                                    wsArqs.ExecutaQuery(cSql)
                                    End If

                                    If objProcessarXML IsNot Nothing Then
                                        Dim nNfeProc As Long

                                        nNfeProc = Convert.ToInt64(strChaveNFCNov.Substring(35, 8))
                                        Call objProcessarXML.Processar_NFCe(strXMLRetorno, 1, nNfeProc, Convert.ToInt32(clsEmp.emp_codigo), Convert.ToInt32(strCX), "")

                                    End If

                                    If objRenneTra IsNot Nothing Then
                                        Call objRenneTra.GED_ProcessarEnvio("NFe" & objRetProt.InfInut.nprot & "-InutNFe.xml." & Format(CLng(strCX), "000"), strXMLRetorno, strEmpresa, objTpEnv)
                                    End If

                                    Exit While

                                End If

                                If objRetProt.InfInut.cstat = 563 Or objRetProt.InfInut.cstat = 206 Or objRetProt.InfInut.cstat = 256 Or objRetProt.InfInut.cstat = 241 Then

                                    Try
                                        objRetProt.InfInut.cstat = 102
                                        objRetProt.InfInut.xMotivo = "Inutilização de Número homologado"

                                        cSql = "update wslinear" & Mid(strChaveNFCNov, 5, 2) & Mid(strChaveNFCNov, 3, 2) & "_arqs Set "
                                        cSql += "WsNProt_trans = '" & objRetProt.infInut.nProt & "', "
                                        cSql += "status_arq = 4, wscstat = " & objRetProt.infInut.cStat & ",wsxmotivo ='Inutilização de Número homologado'"
                                        cSql = cSql & " where chaveNFe = '" & strChaveNFCNov & "'"
                                        wsArqs.ExecutaQuery(cSql)

                                    Catch ex As Exception
                                        CriarArquivoLog("Erro ao processar cStat 563 " & strChaveNFCNov & " em " & objArquivo & " Erro: " & ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
                                    End Try

                                End If

                                If objRetProt.InfInut.cstat = 102 Or objRetProt.InfInut.cstat = 206 Or objRetProt.InfInut.cstat = 241 Or objRetProt.InfInut.cstat = 563 Then

                                    If objProcessarXML IsNot Nothing Then
                                        Dim nNfeProc As Long

                                        nNfeProc = Convert.ToInt64(strChaveNFCNov.Substring(35, 8))
                                        Call objProcessarXML.Processar_NFCe(strXMLRetorno, 1, nNfeProc, Convert.ToInt32(clsEmp.emp_codigo), Convert.ToInt32(strCX), "")
                                    End If

                                    objDocXML.LoadXml(strXMLRetorno)

                                    Try
                                        SalvarXML(objDocXML.InnerXml, pathStorageWS & "\Inutilizados\NFe" & objRetProt.InfInut.nprot & "-InutNFe.xml." & Format(CLng(strCX), "000"))

                                        strImgXML = clsPlugin.ReadFileByteArray(pathStorageWS & "\Inutilizados\NFe" & objRetProt.InfInut.nprot & "-InutNFe.xml." & Format(CLng(strCX), "000"))

                                        cSql = "update wslinear" & Mid(strChaveNFCNov, 5, 2) & Mid(strChaveNFCNov, 3, 2) & "_arqs set "
                                        cSql = cSql & "XMLNFCE_INUT ='" & strImgXML & "', check_rx = 1 "
                                        cSql = cSql & " where chaveNFe = '" & strChaveNFCNov & "'"
                                        wsArqs.ExecutaQuery(cSql)

                                    Catch ex As Exception
                                        CriarArquivoLog("Erro ao salvar arquivo de Inutilizacao: " & ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
                                    End Try

                                ElseIf objRetProt.InfInut.cstat = 110 Or objRetProt.InfInut.cstat = 205 Or objRetProt.InfInut.cstat = 301 Or objRetProt.InfInut.cstat = 302 Or objRetProt.InfInut.cstat = 303 Then

                                    If wsArqs IsNot Nothing Then
                                        cSql = "update wslinear" & Mid(strChaveNFCNov, 5, 2) & Mid(strChaveNFCNov, 3, 2) & "_arqs set "
                                        cSql += "status_arq = 10, wscstat = " & objRetProt.infInut.cStat & ",wsxmotivo ='" & objRetProt.xMotivo & "', check_rx = 1 "
                                        cSql = cSql & "where chaveNFe = '" & strChaveNFCNov & "'"
                                        wsArqs.ExecutaQuery(cSql)
                                    End If

                                    If objProcessarXML IsNot Nothing Then
                                        Dim nNfeProc As Long

                                        nNfeProc = Convert.ToInt64(strChaveNFCNov.Substring(35, 8))
                                        Call objProcessarXML.Processar_NFCe(strXMLRetorno, 4, nNfeProc, Convert.ToInt32(clsEmp.emp_codigo), Convert.ToInt32(strCX), "")
                                    End If

                                Else

                                    Try
                                        Integer.TryParse(Val(Trim(objRetProt.infInut.cStat)), strRetorno)
                                        strCodStatus = RetornaCodStatus(strRetorno)

                                        cSql = "update wslinear" & Mid(strChaveNFCNov, 5, 2) & Mid(strChaveNFCNov, 3, 2) & "_arqs Set "
                                        cSql += "WsNProt_trans = '" & objRetProt.infInut.nProt & "', "
                                        cSql += "status_arq = " & strCodStatus & ", wscstat = " & strRetorno & ",wsxmotivo ='" & objRetProt.infInut.xMotivo & "'"
                                        cSql = cSql & " where chaveNFe = '" & strChaveNFCNov & "'"
                                        wsArqs.ExecutaQuery(cSql)

                                    Catch ex As Exception
                                        CriarArquivoLog("Erro ao atualizar arquivo de Inutilizacao: " & ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
                                    End Try

                                End If

                            Else

                                Try
                                    Integer.TryParse(Val(Trim(objRetProt.infInut.cStat)), strRetorno)
                                    strCodStatus = RetornaCodStatus(strRetorno)

                                    Dim nRetRej As Object = 0
                                    nRetRej = ValidaRejeicao(strRetorno, nVezes, strChaveNFCNov, objRejeicao, objDocXML, objMotivoRej)
                                    If nRetRej = 1 Then
                                        Continue While
                                    End If

                                    cSql = "update wslinear" & Mid(strChaveNFCNov, 5, 2) & Mid(strChaveNFCNov, 3, 2) & "_arqs Set "
                                    cSql += "WsNProt_trans = '" & objRetProt.infInut.nProt & "', "
                                    cSql += "status_arq = " & strCodStatus & ", wscstat = " & strRetorno & ",wsxmotivo ='" & objRetProt.infInut.xMotivo & "'"
                                    cSql = cSql & " where chaveNFe = '" & strChaveNFCNov & "'"
                                    wsArqs.ExecutaQuery(cSql)

                                Catch ex As Exception
                                    CriarArquivoLog("Erro ao atualizar rejeicao: " & ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
                                End Try

                            End If

                            Exit While

                        Catch ex As Exception

                            CriarArquivoLog("Erro na rotina de inutilização de arquivos pendentes. Erro: " & ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
                            Exit While

                        End Try

                    End If

                Else
                    Exit Function

                End If

            End While

            Return True

        Catch ex As Exception
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "", "", False, True, False)
            Return False
        End Try
    End Function

End Class
