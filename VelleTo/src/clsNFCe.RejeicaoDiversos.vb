' Holds NFC-e helpers of the clsNFCe partial class. The main one, ValidaRejeicao, takes a
' rejection status from the authorization web service, rewrites the access key or the XML to suit
' that status, and tells the caller whether to send the XML again. The retry counter, key,
' document and XML text are all passed ByRef, so the caller's copies change and hold the edits
' between attempts. The other members show an alert or QR code, check for a running Integrador
' process, count stored rejections, set the global log folder, and run stress threads that loop
' over product tables.
Imports System.Data.SQLite


Imports System
Imports System.Data
Imports System.Xml
Imports VelleTo.ServiceApi
Imports System.Threading
Imports System.IO.File
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports CydeRo.Entities
Imports VelleTo.Meliuz
Imports VelleTo.ePromo
Imports System.Threading.Thread
Imports VelleTo.My.Resources
Imports VelleTo.Util
Imports VelleTo.clsNFCe_Tps
Imports LinearEstruturaXML.DFe

Partial Public Class clsNFCe


#Region "WSAutorizacao - NFCe"


    ''' <summary>
    ''' Returns 0 for no retry, or 1 or 2 when strChaveNFCe, xmlDoc and strXML were updated for
    ''' another send. In both retry cases iQtdTentativas goes up by one, so a caller that loops
    ''' while the result is nonzero makes at most three edited sends. Any exception inside the
    ''' branches is swallowed, and the result stays at whatever iRetError held before the failure.
    ''' </summary>
    Public Function ValidaRejeicao(icStat As Integer, ByRef iQtdTentativas As Integer, ByRef strChaveNFCe As String, ByRef retEnvio As Object, ByRef xmlDoc As XmlDocument, ByRef strXML As String) As Integer
        Dim iRetError As Integer

        Try
            ' Exit Function leaves the return value unset, so the Integer default of 0 is returned
            ' and no retry happens once three attempts are counted.
            If iQtdTentativas >= 3 Then Exit Function

            GeraLog("VelleTo", "Iniciando validação de Rejeição do WS", "clsNFCe", "wsAutorizacao", False, True, False, False)
            'Consumo indevido, devo aguardar e tentar consultar a nota, caso ele não esteja montado
            'tento montar a Chave da Nota denovo com infos do Arquivo de Retorno
            If icStat = 202 Or icStat = 209 Then
                iRetError = 1
                'Dígito verificador inválido, devo trocar o digito verificador e tentar novamente
                'Cálculo dígito verificador inválido
            ElseIf icStat = 215 Or icStat = 225 Or icStat = 613 Then
                ' Overwrites key position 35 with "9". The next line then rebuilds the check
                ' digit: the first 43 characters are kept and Calcula_DV's result is appended.
                strChaveNFCe = Mid(strChaveNFCe, 1, 34) & "9" & Mid(strChaveNFCe, 36)
                strChaveNFCe = Mid(strChaveNFCe, 1, 43) & Calcula_DV(Mid(strChaveNFCe, 1, 43))
                iRetError = 1
                'altera o ANO do DV para o ano da data do emite
            ElseIf icStat = 615 Then
                Dim yyyy As Object
                ' Two-digit year of the local clock, written into key positions 3-4 before the
                ' check digit is recomputed.
                yyyy = Date.Now.ToString("yy")
                strChaveNFCe = Mid(strChaveNFCe, 1, 2) & yyyy & Mid(strChaveNFCe, 5)
                strChaveNFCe = Mid(strChaveNFCe, 1, 43) & Calcula_DV(Mid(strChaveNFCe, 1, 43))
                iRetError = 1
                'altera o MES do DV para o MES da data do emite
            ElseIf icStat = 616 Then
                Dim MM As Object
                ' Two-digit month, written into key positions 5-6.
                MM = Date.Now.ToString("MM")
                strChaveNFCe = Mid(strChaveNFCe, 1, 4) & MM & Mid(strChaveNFCe, 7)
                strChaveNFCe = Mid(strChaveNFCe, 1, 43) & Calcula_DV(Mid(strChaveNFCe, 1, 43))
                iRetError = 1
            ElseIf icStat = 236 Or icStat = 253 Or icStat = 502 Then
                ' Keeps the key body and only replaces the last character with a freshly computed
                ' check digit.
                strChaveNFCe = Mid(strChaveNFCe, 1, 43) & Calcula_DV(Mid(strChaveNFCe, 1, 43))
                iRetError = 1
            ElseIf (icStat = 704 Or icStat = 703) And Mid(strChaveNFCe, 35, 1) = "9" Then
                Try

                    GeraLog("VelleTo", "Tratativa " & icStat & " dhRecbto = " & retEnvio.dhRecbto & " Horário Local: " & RetDataNowNFCe(), "clsNFCe", "ValidaRejeicao", False, True, False, False)

                    ' Assigning TimeOfDay sets the machine's system time of day to the service's
                    ' receipt time. RetDataNowNFCe should then produce a timestamp that agrees
                    ' with the server.
                    TimeOfDay = Format(retEnvio.dhRecbto, "yyyy-MM-dd HH:mm:ss")
                    GeraLog("VelleTo", "DataHora alterado. DataHora Local: " & RetDataNowNFCe(), "clsNFCe", "ValidaRejeicao", False, True, False, False)

                    ' Reaches the target by position: the seventh child of the first child of
                    ' infNFe. If that element order changes, a different node gets overwritten or
                    ' an exception leaves iRetError at 0.
                    xmlDoc.GetElementsByTagName("NFe").Item(0).ChildNodes.Item(0).ChildNodes.Item(0).ChildNodes.Item(6).InnerText = RetDataNowNFCe()

                    iRetError = 1
                Catch ex As Exception

                End Try
            ElseIf icStat = 526 Then
                Dim sDhEmiAA As Object
                Dim sDhEmimm As Object
                'altera o ANO DA CHAVE da NFe para o ANO da data de emissão
                sDhEmiAA = Mid(xmlDoc.GetElementsByTagName("dhEmi").Item(0).ChildNodes.Item(0).InnerText, 3, 2)
                strChaveNFCe = Mid(strChaveNFCe, 1, 2) & sDhEmiAA & Mid(strChaveNFCe, 5)
                'altera o MES DA CHAVE da NFe para O MES da data de emissão
                sDhEmimm = Mid(xmlDoc.GetElementsByTagName("dhEmi").Item(0).ChildNodes.Item(0).InnerText, 6, 2)
                strChaveNFCe = Mid(strChaveNFCe, 1, 4) & sDhEmimm & Mid(strChaveNFCe, 7)
                strChaveNFCe = Mid(strChaveNFCe, 1, 43) & Calcula_DV(Mid(strChaveNFCe, 1, 43))
                ' Returns 2 instead of 1, but the retry steps below treat both values the same
                ' way.
                iRetError = 2
                'Caso o sistema retorne a rejeição 878, o endereço da pagina de impressão do pedido é muito longo (maior que 80 caracters)
            ElseIf icStat = 878 Then
                Dim endereco As Object

                ' The emitter's state (enderEmit/UF) picks the consultation address; after the
                ' first send NFe holds infNFe, infNFeSupl (qrCode, urlChave) and Signature.
                endereco = xmlDoc.GetElementsByTagName("enderEmit").Item(0)("UF").InnerText


                ' The service's address for that state replaces urlChave in infNFeSupl.
                xmlDoc.GetElementsByTagName("NFe").Item(0).ChildNodes.Item(1).ChildNodes.Item(1).InnerText = _sefazServiceBanco.GetUrl(0, endereco)

                ' A failing lookup or missing enderEmit/UF jumps to the outer Catch before this
                ' line, so the result stays 0.
                iRetError = 1

            End If
        Catch
        End Try

        ' The steps below keep the XML in line with whatever key the branch produced.
        If iRetError = 1 Or iRetError = 2 Then
            iQtdTentativas += 1
            Try
                ' The Id attribute must be "NFe" followed by the current key, or the document no
                ' longer matches its key.
                xmlDoc("NFe")("infNFe").SetAttribute("Id", "NFe" & strChaveNFCe)
                ' cDV gets the same digit as the key's last character, since both come from
                ' Calcula_DV over the first 43 characters. A failure here is swallowed, and strXML
                ' is still refreshed on the next line.
                xmlDoc.GetElementsByTagName("cDV").Item(0).ChildNodes.Item(0).InnerText = Calcula_DV(Mid(strChaveNFCe, 1, 43))
            Catch ex As Exception
            End Try
            strXML = xmlDoc.InnerXml
            GeraLog("VelleTo", "icStat = " & icStat & " - Será feito nova tentativa de transmissão do XML", "clsNFCe", "ValidaRejeicao", False, False, False, False)
            ' Waits 800 ms before the caller sends again.
            Thread.Sleep(800)
        End If

        ValidaRejeicao = iRetError
    End Function

#End Region

#Region "TestesDiversos"
    ''' <summary>
    ''' Opens the alert without blocking (Show, not ShowDialog) and keeps it above other windows.
    ''' The result is True whenever the form could be created.
    ''' </summary>
    Public Function Exibir_Alerta(TextoProduto As String, TextoPreco As String, TextoPrecoVarejo As String, Optional TempoExibicao As Integer = 6, Optional UnidMedida As String = "UN") As Boolean
        Dim NovoAlertaPreco As New FrmAlerta
        NovoAlertaPreco.FrmAlerta_Valores(TextoProduto, TextoPreco, TextoPrecoVarejo, TempoExibicao, UnidMedida)
        NovoAlertaPreco.TopMost = True

        NovoAlertaPreco.Show()
        Return True
    End Function

    ''' <summary>
    ''' The loop runs for TotalThread values 1 through 10, so ten pairs (twenty threads) are
    ''' started. The function returns without waiting for them.
    ''' </summary>
    Public Function Teste_Stress_PLU()
        Dim TotalThread As Integer = 1

        Do Until TotalThread = 11

            Dim t As New Thread(Sub() Teste_Stress_PLU_vbRichClient5())
            t.Start()

            Dim t1 As New Thread(Sub() Teste_Stress_PLU_Datatable())
            t1.Start()

            TotalThread += 1
        Loop
        Return True
    End Function

    ''' <summary>
    ''' vbFalse is 0, so Do Until vbFalse never ends by its condition. It stops only when an
    ''' exception reaches the outer Catch. Each pass opens a new late-bound connection and scans all
    ''' product rows.
    ''' </summary>
    Private Function Teste_Stress_PLU_vbRichClient5()
        Try
            Do Until vbFalse
                Dim cn As Object = CreateObject("vbRichClient5.cConnection")
                cn.OpenDB(AppPath & "\Plu_meu.mdb", My.Settings.SenhaBancoPDV, True)
                Dim qry As String = "select * from produtos"
                Dim rs As Object = cn.openrecordset(qry)
                Do Until rs.eof
                    qry = rs("nome_c").Value
                    Try
                        ' The three statements run for every row. A failure in any of them beeps
                        ' and moves on to the next row instead of stopping the scan.
                        cn.execute("CREATE TABLE copied AS SELECT * FROM mytable WHERE 0")
                        cn.execute("drop table produtos2")
                        cn.Execute("CREATE TABLE `empresa`(`emp_codigo` INT, `razao` TEXT, `fantasia` TEXT, `cnpj` TEXT, `endereco` TEXT, `numero` TEXT, `bairro` TEXT, `cidade` TEXT, `cidadeibge` TEXT, `uf` TEXT,`ufibge` INT,`ie` TEXT,`im` TEXT,`telefone` TEXT, `cep` TEXT, regime INT, CSC Text, idToken INT, CER_A1 TEXT, CER_PASS TEXT)")

                    Catch ex As Exception
                        Beep()

                    End Try
                    rs.MoveNext()
                Loop
            Loop
        Catch ex As Exception
            Beep()
        End Try

    End Function
    ''' <summary>
    ''' Returns one more than the stored QtdRej, for example 3 when 2 rejections are recorded. It
    ''' returns 1 when no record is found or the lookup throws.
    ''' </summary>
    Public Function RetornarQtdRej(wsArqs As CydeRoArqs) As Integer

        Try
            Dim WSLArqs As CydeRoArqs = wsArqs.BuscarObjUnico()
            If Not WSLArqs Is Nothing Then
                RetornarQtdRej = WSLArqs.QtdRej + 1
            Else
                RetornarQtdRej = 1
            End If
        Catch ex As Exception
            RetornarQtdRej = 1
        End Try

    End Function
    ''' <summary>
    ''' Same endless scan as the vbRichClient5 version, but it goes through ClsDAL and reads
    ''' plu_meu.mdb into a DataTable while writing to plu.mdb. Errors on single rows are ignored
    ''' silently.
    ''' </summary>
    Private Function Teste_Stress_PLU_Datatable()
        Dim dal As New ClsDAL
        Dim qry As String

        Try
            Do Until vbFalse

                qry = "select * from produtos"
                Dim dt As DataTable = dal.ExecutaQueryDT(qry, "plu_meu.mdb")
                For Each row As DataRow In dt.Rows
                    qry = row("nome_s")
                    Try
                        dal.ExecuteSQL("CREATE TABLE `empresa`(`emp_codigo` INT, `razao` TEXT, `fantasia` TEXT, `cnpj` TEXT, `endereco` TEXT, `numero` TEXT, `bairro` TEXT, `cidade` TEXT, `cidadeibge` TEXT, `uf` TEXT,`ufibge` INT,`ie` TEXT,`im` TEXT,`telefone` TEXT, `cep` TEXT, regime INT, CSC Text, idToken INT, CER_A1 TEXT, CER_PASS TEXT)", AppPath & "\plu.mdb", 0)

                    Catch ex As Exception
                    End Try

                Next
            Loop
        Catch ex As Exception
            Beep()
        End Try

    End Function


#End Region


    ''' <summary>
    ''' Delegates to CyteDor.Util.ExibirQRCode. Its result and the ByRef PathFileQrCode come from
    ''' that call, and any exception becomes False.
    ''' </summary>
    Public Function ExibirQRCode(Str_QRCode As String, id_Pedido As String, TeclaEntra As Integer, TeclaSair As Integer, ByRef PathFileQrCode As String, Optional MostrarQrCode As Boolean = True) As Boolean
        Try
            Return CyteDor.Util.ExibirQRCode(id_Pedido, Str_QRCode, Nothing, Nothing, PathFileQrCode, TeclaEntra, TeclaSair, MostrarQrCode)
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function ImprimirDanfeNFCe(PortaCOM As Integer, NomeImpresora As String, ModeloImpressora As String) As Boolean

    End Function

    ''' <summary>
    ''' Returns True and sets VersaoIntegrador from the first process named "Integrador". With no
    ''' such process, UBound of the empty array is -1 and the loop never runs, so the result is
    ''' False. An exception while reading MainModule also gives False.
    ''' </summary>
    Public Function Validar_Execucao_Integrador(Optional ByRef VersaoIntegrador As String = "") As Boolean
        Dim oProcessIntegrador As Process()
        Dim VerIntegrador As Integer
        Validar_Execucao_Integrador = False

        Try

            oProcessIntegrador = Process.GetProcessesByName("Integrador")

            Dim thisProcess As Process = Process.GetCurrentProcess
            For VerIntegrador = 0 To UBound(oProcessIntegrador)

                Dim versionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(oProcessIntegrador(VerIntegrador).MainModule.FileName)
                VersaoIntegrador = versionInfo.FileVersion
                oProcessIntegrador(VerIntegrador).ProcessName.ToUpper()
                Validar_Execucao_Integrador = True
                Exit For
            Next
        Catch
            Validar_Execucao_Integrador = False
        End Try
    End Function
    ''' <summary>
    ''' Sets the shared PathLogXMLGlobal, so every later log write that uses it goes to the new
    ''' folder.
    ''' </summary>
    Public Function SetPastaLogs(PathLogs As String)
        PathLogXMLGlobal = PathLogs
        Return True
    End Function

End Class
