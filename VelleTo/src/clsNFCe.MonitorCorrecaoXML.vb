' Manages a background NFC-e monitor window and repairs rejected NFC-e XML so it can be sent
' again. IniciaMonitor creates and minimizes the monitor form and keeps it in FrmM until
' FinalizaMonitor closes it. Corrir_XML takes a rejected document and its status code, edits the
' matching field by its position in the tree, and may re-sign the document, query the key through
' wsConsultaChave, wrap the result in nfeProc and update the matching row of a per-key table. The
' remaining members generate QR codes, build or check keys by delegating to mdlGeral, and map
' status codes onto internal categories.
Imports CydeRo.Entities
Imports System.Xml
Imports System.Drawing
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports VelleTo.mdlGeral

Partial Public Class clsNFCe
    ''' <summary>
    ''' Form created by IniciaMonitor and closed by FinalizaMonitor; it is typed as Object, so every
    ''' property set on it is resolved at run time.
    ''' </summary>
    Dim FrmM As Object


    ''' <summary>
    ''' Returns True once the form is shown, or False after logging any exception; the form's
    ''' folders are built from strPath, so "C:\App" gives "C:\App\nfce\contingencia" and
    ''' "C:\App\nfce\pendentes".
    ''' </summary>
    Public Function IniciaMonitor(strPath As String, ByRef clsEmp As Object, bGeraQrCode As Boolean, strCX As String,
                                  Optional iTipoMonitor As Integer = 1, Optional iLoja As Integer = 0, Optional strVersaoLayout As String = "4.00") As Boolean

        Try

            CriarArquivoLog("Iniciando Monitor Tipo " & iTipoMonitor & " - strCX = " & strCX & " strPath = " & strPath)

            ' Stores the register id module-wide before the form exists, so anything the form
            ' reads from mdlGeral already sees it.
            mdlGeral.CaixaImpressora = strCX


            FrmM = New FrmMonitorNFCe
            FrmM.clsEmp = clsEmp
            FrmM.strCX = strCX
            FrmM.strPath = strPath & "\nfce\contingencia"
            FrmM.strPathPend = strPath & "\nfce\pendentes"
            FrmM.bGeraQrCodeXml = bGeraQrCode
            FrmM.ItipoMonitor = iTipoMonitor
            FrmM.iLoja = iLoja
            FrmM.strVersaoLayout = strVersaoLayout
            ' Copies this instance's environment and timeout settings, so values changed after
            ' this call do not reach the running monitor.
            FrmM.TipoAmbiente = _TipoAmbiente
            FrmM.TimeOutTransmissao = _TimeOutTransmissao
            FrmM.Show()
            ' The window state is set after Show, so the form is created visible and then
            ' minimized.
            FrmM.WindowState = System.Windows.Forms.FormWindowState.Minimized

            Return True

        Catch ex As Exception

            CriarArquivoLog("Erro ao Iniciar Monitor - " & ex.Message & " / " & ex.StackTrace, "clsNFCe", "IniciaMonitor")
            Return False

        End Try

    End Function

    Public Sub FinalizaMonitor()
        ' Skips everything when IniciaMonitor has never assigned a form.
        If Not FrmM Is Nothing Then
            CriarArquivoLog("Finalizar Monitor NFCe...")
            FrmM.Close()
            FrmM.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Returns the corrected XML, or an empty string when icStat has no branch below. Any exception
    ''' is swallowed and leaves the return value unassigned, so the caller gets Nothing. chaveNFe,
    ''' StatusConsulta and strRetCons are ByRef outputs that are set only on the query path.
    ''' </summary>
    Public Function Corrir_XML(strXML As String, icStat As Integer, iCaixa As String, clsEmp As Object, ByRef StatusConsulta As Integer, Optional ByVal WsArqs As Object = Nothing, Optional ByRef strRetCons As Object = Nothing, Optional ByRef chaveNFe As String = "") As String
        Try
            Dim strNovaChave As String
            Dim strXML_Out As String = ""
            Dim i As Integer
            Dim iCodNumero As Integer
            Dim cNF As String
            Dim dtEmi As String
            Dim strVersao As String
            Dim cDV As Long
            Dim xDoc As New XmlDocument
            Dim xDoc_ As New XmlDocument
            Dim xDocRetorno As New XmlDocument
            Dim xDocNody As New XmlDocument
            Dim nodMessage As XmlNode
            Dim XmlNode As XmlNode
            Dim clAssinar As New clsNFCe
            Dim xmlRetorno As New XmlDocument
            Dim strNodeReprovado As String
            Dim strMotivoReprovado As String = ""
            Dim nfeProc As New Collection
            Dim objRetCons As Object
            Dim strJson As String
            Dim nNF As Integer
            Dim cUF As Integer
            Dim tpEmis As Integer
            Dim dtEmis As String
            Dim Modelo As Integer
            Dim cChNFe As String
            Dim Serie As Integer
            Dim strCNPJ As String
            Dim RetAss As String
            Dim xDocR As XmlDocument
            Dim xmlAssinatura As XmlNode
            Dim Nota As String
            Dim nNfeMemoria As Long
            Dim Versao As String = ""
            Dim strAssinado As String = ""

            ' The namespaces are removed so that the unqualified XPath "//Signature" and the later
            ' searches match elements by plain name.
            strXML = Replace(strXML, "xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
            strXML = Replace(strXML, "xmlns=""http://www.w3.org/2000/09/xmldsig#""", "")

            xDoc.LoadXml(strXML)

            xmlAssinatura = xDoc.SelectSingleNode("//Signature")

            ' Reads by position. infNFe is the first child of NFe, its first attribute is taken as
            ' the Id and its second as the layout version.
            cChNFe = xDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).Attributes.Item(0).InnerText
            Versao = xDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).Attributes.Item(1).InnerText

            cNF = xDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(1).InnerText
            iCodNumero = xDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(0).InnerText
            ' The 3.10 layout puts one more element before these fields, so each index is one
            ' higher than in 4.00. Any other version leaves Nota empty, and CDate then throws.
            If Versao = "3.10" Then
                nNF = xDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(5).InnerText
                nNfeMemoria = xDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(6).InnerText
                tpEmis = xDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(12).InnerText
                Nota = xDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(7).InnerText
            ElseIf Versao = "4.00" Then
                nNF = xDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(4).InnerText
                nNfeMemoria = xDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(5).InnerText
                tpEmis = xDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(11).InnerText
                Nota = xDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(6).InnerText
            End If
            ' Keeps only the first 10 characters of the date text and turns them into dd/MM/yyyy,
            ' the form GerarChaveNFe and the SQL filters below expect.
            Nota = Format(CDate(Strings.Left(Nota, 10)), "dd/MM/yyyy")

            If icStat = 539 Or icStat = 613 Or icStat = 562 Or icStat = 204 Then

                CriarLog("Corrigir_XML (" & icStat & ")", "clsNFCe", "Corrir_XML")

                strJson = ""
                If icStat = 539 Then '539
                    strNovaChave = GerarChaveNFe(iCodNumero, clsEmp.cnpj, 65, nNF, nNfeMemoria, 1, cNF, cDV, Nota)
                Else '613,562
                    ' Strips the three-character "NFe" prefix from the Id, so the current key is
                    ' queried unchanged.
                    strNovaChave = Mid(cChNFe, 4)
                End If

                ' If the query fails, nothing in this block runs and, since these codes have no
                ' case below, the function returns an empty string.
                If wsConsultaChave(clsEmp, objRetCons, clsEmp.Uf, strNovaChave, "65", strJson, Versao) Then

                    If icStat = 539 Then

                        Dim nidenode As XmlNode = xDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0)


                        ' Replaces the Id and then the emission type and check digit inside the
                        ' first child of infNFe, so the key and its fields agree before signing.
                        xDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).Attributes.Item(0).InnerText = "NFe" & strNovaChave

                        Select Case Versao
                            Case "3.10"
                                nidenode.ChildNodes(12).InnerText = 1
                                nidenode.ChildNodes(13).InnerText = cDV
                            Case "4.00"
                                nidenode.ChildNodes(11).InnerText = 1
                                nidenode.ChildNodes(12).InnerText = cDV
                        End Select

                    End If

                    ' The old Signature and infNFeSupl are removed before re-signing;
                    ' xmlAssinatura is reused to hold the second node.
                    If Not xmlAssinatura Is Nothing Then xDoc.GetElementsByTagName("NFe").Item(0).RemoveChild(xmlAssinatura)
                    xmlAssinatura = xDoc.SelectSingleNode("//infNFeSupl")
                    If Not xmlAssinatura Is Nothing Then xDoc.GetElementsByTagName("NFe").Item(0).RemoveChild(xmlAssinatura)

                    ' If signing throws, the error is ignored and xDoc keeps the unsigned document
                    ' with both nodes removed.
                    Try
                        AssinarValidar(xDoc.InnerXml, RetAss, strAssinado, clsEmp, True, True)
                        xDoc.LoadXml(strAssinado)
                    Catch ex As Exception

                    End Try


                    strJson = Mid(strJson, 39)

                    ' The document is captured here because the next line reloads xDoc with the
                    ' query response.
                    strXML_Out = xDoc.InnerXml

                    xDoc.LoadXml(objXmlToStrXml(objRetCons))
                    StatusConsulta = objRetCons.cStat
                    strRetCons = objRetCons


                    ' Statuses other than 100, 150 and 101 return the re-signed document with no
                    ' protocol attached.
                    Select Case objRetCons.cStat
                        Case 100, 150
                            ' The protocol is the inner XML of the last child of the response's
                            ' second top-level node, wrapped with the invoice in nfeProc.
                            strXML_Out = "<nfeProc versao=""4.00"">" & strXML_Out & "<protNFe versao=""4.00"">" & xDoc.ChildNodes(1).LastChild.InnerXml & "</protNFe></nfeProc>"

                            If Not WsArqs Is Nothing Then

                                ' The table name uses characters 5-6 and then 3-4 of the old key,
                                ' so a key starting "123456" targets wslinear5634_arqs. The row is
                                ' matched by old key, date, number and register, and the new key
                                ' is stored in it.
                                cSql = "update wslinear" & Mid(chaveNFe, 5, 2) & Mid(chaveNFe, 3, 2) & "_arqs set "
                                cSql = cSql & "WsdhRecbto = '" & objRetCons.protNFe.infProt.dhRecbto.ToString & "', "
                                cSql = cSql & "wscstat = " & Val(objRetCons.cStat) & ", "
                                cSql += "wsxmotivo ='" & Replace(CStr(objRetCons.xMotivo), "'", "''") & "',WsNProt_trans='" & Replace(CStr(objRetCons.protNFe.infProt.nProt), "'", "''")
                                cSql = cSql & "', ChaveNFe = '" & Replace(strNovaChave, "'", "''") & "', status_arq = 1 where ChaveNFe = '" & Replace(chaveNFe, "'", "''") & "' and data = '" & Format(CDate(Nota), "yyyy-MM-dd") & "' and num_nfce = " & nNfeMemoria & " and caixa = " & iCaixa

                                WsArqs.ExecutaQuery(cSql)

                            End If

                            ' The caller's key is replaced only after the row update, because the
                            ' WHERE clause still needs the old key.
                            chaveNFe = strNovaChave

                        Case 101

                            ' Same as the 100/150 path, except that the protocol comes from the
                            ' seventh child of that node and status_arq is 2 instead of 1.
                            strXML_Out = "<nfeProc versao=""4.00"">" & strXML_Out & "<protNFe versao=""4.00"">" & xDoc.ChildNodes(1).ChildNodes(6).InnerXml & "</protNFe></nfeProc>"

                            If Not WsArqs Is Nothing Then

                                cSql = "update wslinear" & Mid(chaveNFe, 5, 2) & Mid(chaveNFe, 3, 2) & "_arqs set "
                                cSql = cSql & "WsdhRecbto = '" & objRetCons.protNFe.infProt.dhRecbto.ToString & "', "
                                cSql = cSql & "wscstat = " & Val(objRetCons.cStat) & ", "
                                cSql += "wsxmotivo ='" & Replace(CStr(objRetCons.xMotivo), "'", "''") & "',WsNProt_trans='" & Replace(CStr(objRetCons.protNFe.infProt.nProt), "'", "''")
                                cSql = cSql & "', ChaveNFe = '" & Replace(strNovaChave, "'", "''") & "', status_arq = 2 where ChaveNFe = '" & Replace(chaveNFe, "'", "''") & "' and data = '" & Format(CDate(Nota), "yyyy-MM-dd") & "' and num_nfce = " & nNfeMemoria & " and caixa = " & iCaixa

                                WsArqs.ExecutaQuery(cSql)

                            End If

                            chaveNFe = strNovaChave

                    End Select

                End If

            End If

            ' This second dispatch runs after the block above. None of its codes match 539, 613,
            ' 562 or 204, so at most one of the two dispatches edits a document.
            Select Case icStat
                Case 227, 236, 253, 502 '227/236/253/502 - PROBLEMA NA CHAVE DE ACESSO

                    ' Unlike the 539 path, this keeps the emission type read from the document and
                    ' only rewrites the Id, without re-signing.
                    strNovaChave = GerarChaveNFe(iCodNumero, clsEmp.cnpj, 65, nNF, nNfeMemoria, tpEmis, cNF, cDV, Nota)
                    xDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).Attributes.Item(0).InnerText = "NFe" & strNovaChave

                    strXML_Out = xDoc.InnerXml

                    If Not WsArqs Is Nothing Then

                        cSql = "update wslinear" & Mid(chaveNFe, 5, 2) & Mid(chaveNFe, 3, 2) & "_arqs set "
                        cSql = cSql & "ChaveNFe = '" & Replace(strNovaChave, "'", "''") & "' where ChaveNFe = '" & Replace(chaveNFe, "'", "''") & "' and data = '" & Format(CDate(Nota), "yyyy-MM-dd") & "' and num_nfce = " & nNfeMemoria & " and caixa = " & iCaixa

                        WsArqs.ExecutaQuery(cSql)

                    End If

                    chaveNFe = strNovaChave


                Case 228, 315, 703, 704

                    ' Replaces the emission date element at its version-specific position with the
                    ' current time from a fresh clsNFCe.
                    Select Case Versao
                        Case "3.10"
                            xDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(7).InnerText = clAssinar.RetDataNowNFCe
                        Case "4.00"
                            xDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(6).InnerText = clAssinar.RetDataNowNFCe
                    End Select

                    strXML_Out = xDoc.InnerXml

                Case 207, 209, 229, 230, 231, 249 'Corrigir IE 

                    ' Each of the following cases overwrites one positional field with the value
                    ' held in clsEmp and returns the document unsigned.
                    xDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(1).ChildNodes(4).InnerText = clsEmp.IE
                    strXML_Out = xDoc.InnerXml

                Case 213, 245 'Corrigir CNPJ 

                    xDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(1).ChildNodes(0).InnerText = clsEmp.CNPJ
                    strXML_Out = xDoc.InnerXml

                Case 226, 250 'Corrigir UF Codigo

                    xDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(0).InnerText = clsEmp.UF_IBGE
                    strXML_Out = xDoc.InnerXml

                Case 270, 271, 272, 273 'Corrigir Cod Municipio:

                    xDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(1).ChildNodes(3).ChildNodes(4).InnerText = clsEmp.CidadeIBGE
                    strXML_Out = xDoc.InnerXml

                Case 247 'Corrigir Sigla UF

                    xDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(1).ChildNodes(3).ChildNodes(6).InnerText = clsEmp.UF
                    strXML_Out = xDoc.InnerXml
            End Select

            Corrir_XML = strXML_Out

        Catch ex As Exception


        End Try

    End Function

    Public Function Calcular_DV(Chave As String) As Integer
        Calcular_DV = Calcula_DV(Chave)
    End Function

    ''' <summary>
    ''' Each QR module is drawn iQrScale pixels wide at error-correction level M. An empty
    ''' strCaminho saves qrCode.png in AppPath, and any error returns False.
    ''' </summary>
    Public Function GerarQrCode(strURL As String, Optional strCaminho As String = "", Optional iQrScale As Integer = 3) As Boolean

        Try

            Dim pbQrCode As New PictureBox

            Dim oEncoder As New QRCoder.QRCodeGenerator


            Dim bmp As Bitmap = New QRCoder.QRCode(oEncoder.CreateQrCode(strURL, QRCoder.QRCodeGenerator.ECCLevel.M)).GetGraphic(iQrScale)

            pbQrCode.Image = bmp

            If strCaminho = "" Then
                strCaminho = AppPath & "\qrCode.png"
            End If

            pbQrCode.Image.Save(strCaminho)

            GerarQrCode = True

        Catch ex As Exception
            GerarQrCode = False
        End Try
    End Function

    Public Function GerarChaveNFe(cUF As Integer, CNPJ As String, Modelo As Integer, Serie As Integer, nNF As Long, tpEmis As Integer, ByRef cNF As String, ByRef cDV As Long, Optional sData As String = "") As String
        Return mdlGeral.GerarChaveNFe(cUF, CNPJ, Modelo, Serie, nNF, tpEmis, cNF, cDV, sData)
    End Function

    Public Function GerarEndQRCodeXML(strXML As String, Optional DigestValueHash As String = "", Optional sVersaoLayout As String = "4.00", Optional sCSC As String = "", Optional sIdtoken As String = "", Optional urlQrcode As String = "") As String
        Return GerarEndQRCode(strXML, DigestValueHash, sVersaoLayout, sCSC, sIdtoken, urlQrcode)
    End Function

    ''' <summary>
    ''' icStat is ByRef, so alias codes are rewritten for the caller. For example, 218 becomes 101
    ''' and returns 2, and 256 becomes 102 and returns 4. Codes found in codStatus return 9, and
    ''' every other code returns 5.
    ''' </summary>
    Public Function RetornaCodStatus(ByRef icStat As Integer) As Integer

        Dim codStatus() As Integer = {9001, 9003, 9006, 9007, 9008, 9009, 9010, 9011, 9012, 9013, 9016, 9018, 9019, 9022, 9999}

        Try

            If icStat = 100 Or icStat = 150 Then
                Return 1
            ElseIf icStat = 101 Or icStat = 218 Then
                icStat = 101
                Return 2
            ElseIf icStat = 102 Or icStat = 256 Or icStat = 241 Or icStat = 563 Then
                icStat = 102
                Return 4
            ElseIf icStat = 110 Or icStat = 205 Or icStat = 301 Or icStat = 302 Or icStat = 303 Or icStat = 305 Or icStat = 358 Then
                Return 10
            ElseIf codStatus.Contains(icStat) Then
                Return 9
            Else
                Return 5
            End If

        Catch ex As Exception
            Return 5

        End Try

    End Function

End Class
