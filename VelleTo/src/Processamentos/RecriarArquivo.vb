' Asks a service, through clsWsPDV, for the records whose files must be recreated for a filial and
' caixa, and has a plugin object rebuild each one as an RV, TF or XML file. Each rebuilt file is
' then read back and sent with the record, and a final count is reported.
' trVerificarArquivosRecriar starts a low-priority background thread on VerificarArquivosRecriar,
' guarded by the executarThreadRecriar flag so a new run starts only when none is active. That
' thread calls Retornar and then Recriar, which calls Processar once per record and Finalizar once
' at the end. The plugin given to trVerificarArquivosRecriar is kept in clsPluginDLL and must be
' set before Recriar runs.
Imports VelleTo.RetornosWS
Imports Newtonsoft.Json

Namespace Processamentos
<ComClass()>
Public Class RecriarArquivo

    Private strRetorno As New List(Of retRecriarArquivoDados)
    Private trd As Threading.Thread
    Private threadRecriarArquivo As Threading.Thread
    ''' <summary>
    ''' Late-bound plugin set by trVerificarArquivosRecriar; Recriar calls RecriarRV, RecriarTF,
    ''' RecriarXML and LimparFidelidade on it, and these are resolved only at run time.
    ''' </summary>
    Private clsPluginDLL As Object

    ''' <summary>
    ''' Replaces the caller's list with a new empty one that the service call fills. Returns the
    ''' service's result, or False after logging any exception.
    ''' </summary>
    Public Function Retornar(ByVal filial As Integer, ByVal caixa As Integer, ByRef objRetornoDados As List(Of retRecriarArquivoDados)) As Boolean
        Try
            Dim web As New clsWsPDV

            objRetornoDados = New List(Of retRecriarArquivoDados)

            Return web.RecriarArquivo_Retornar(filial, caixa, objRetornoDados)
        Catch ex As Exception
            CriarLog("Erro: " & ex.Message & " / " & ex.StackTrace, "RecriarArquivo", "RecriarArquivo_Retornar", False, True, False)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Serialises the record, with the status and situacao set by Recriar, to JSON and sends it
    ''' along with the file text and file name.
    ''' </summary>
    Public Function Processar(ByVal numero As retRecriarArquivoDados, ByVal retArquivo As String, ByVal NomeArquivo As String) As Boolean
        Try
            Dim jsonDadosMov As String = JsonConvert.SerializeObject(numero)

            Dim web As New clsWsPDV

            Return web.RecriarArquivo_Processar(jsonDadosMov, retArquivo, NomeArquivo)

        Catch ex As Exception
            CriarLog("Erro: " & ex.Message & " / " & ex.StackTrace, "RecriarArquivo", "Processar", False, True, False)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Does nothing while executarThreadRecriar is True. filial and caixa go into a list because
    ''' Thread.Start passes a single Object to the thread method.
    ''' </summary>
    Public Sub trVerificarArquivosRecriar(ByVal filial As Integer, ByVal caixa As Integer, ByVal clsPlugin As Object) ' ativado via dll
        Try
            If executarThreadRecriar = False Then
                executarThreadRecriar = True

                Dim lstParam As New List(Of Object)

                lstParam.Add(filial)
                lstParam.Add(caixa)


                clsPluginDLL = clsPlugin

                threadRecriarArquivo = New Threading.Thread(AddressOf VerificarArquivosRecriar)
                threadRecriarArquivo.IsBackground = True
                threadRecriarArquivo.Priority = Threading.ThreadPriority.Lowest
                threadRecriarArquivo.Start(lstParam)

                If Not threadRecriarArquivo.IsAlive Then
                    executarThreadRecriar = False
                End If
            End If
        Catch ex As Exception
            ' Clears the flag after a failed start so a later call can try again.
            executarThreadRecriar = False
            CriarLog("Erro: " & ex.Message & " / " & ex.StackTrace, "RecriarArquivo", "trVerificarArquivosRecriar", False, True, False)
        End Try

    End Sub
    ''' <summary>
    ''' Reads filial from index 0 and caixa from index 1, the order trVerificarArquivosRecriar used.
    ''' The flag is cleared on every path, including errors, so the next trigger can start a new
    ''' run.
    ''' </summary>
    Public Sub VerificarArquivosRecriar(ByVal parametro As Object) ' chamado por trVerificarArquivosRecriar
        Try
            Dim lstRetorno As New List(Of retRecriarArquivoDados)
            Dim lstParam As List(Of Object) = parametro
            Dim filial As Integer = lstParam(0)
            Dim caixa As Integer = lstParam(1)

            If Retornar(filial, caixa, lstRetorno) Then
                Recriar(lstRetorno)
            Else
                CriarLog("Não houve retorno dos dados", "RecriarArquivo", "VerificarArquivosRecriar", False, True, False)
            End If

            executarThreadRecriar = False
        Catch ex As Exception
            CriarLog("Erro: " & ex.Message & " / " & ex.StackTrace, "RecriarArquivo", "VerificarArquivosRecriar", False, True, False)
            executarThreadRecriar = False
        End Try
    End Sub
    ''' <summary>
    ''' For each record, calls the plugin, sets status and situacao, and sends the record through
    ''' Processar. The final status depends on whether the expected file exists and has content.
    ''' </summary>
    Public Sub Recriar(ByVal objRetornoDados As List(Of retRecriarArquivoDados))
        Try
            Dim contador As Long

            Dim strRetornoNFCe As String = ""
            Dim strRetornoRV As String = ""
            Dim TipoArq As String = ""

            Dim Arquivo As String = ""
            Dim rv As String
            Dim nf As Long

            ' With Nothing or an empty list, nothing is logged, no record is sent and Finalizar is
            ' not called.
            If Not IsNothing(objRetornoDados) AndAlso objRetornoDados.Count > 0 Then
                CriarLog("Iniciando recriação de arquivos do CydeRo. Quantidade de Registros: " & objRetornoDados.Count, "RecriarArquivo", "Recriar", False, False, False)
                For Each Reg As retRecriarArquivoDados In objRetornoDados

                    Try
                        strRetornoNFCe = ""
                        strRetornoRV = ""
                        Dim Result As Boolean = False
                        rv = "0"
                        nf = 0
                        ' rv and nf are written back to the record after the plugin call, so
                        ' Processar sends any values changed here, such as an nf found by the XML
                        ' lookup.
                        rv = Reg.rv.ToString()
                        nf = Reg.numeroNFCe

                        CriarLog("Recriando registro data: " & Convert.ToDateTime(Reg.data).ToString("yyyy-MM-dd") & " / caixa: " & Reg.caixa & " / serie: " & Reg.serie & " NF: " & nf & " / RV: " & rv & " / Tipo_recriar: " & Reg.tipo_recriar, "RecriarArquivo", "Recriar", False, False, False)

                        ' RV and TF pass nf when it is positive, otherwise rv, and the mode
                        ' argument is 2 for nf or 1 for rv. Example: nf=0, rv="1234", caixa 7
                        ' gives number 1234, mode 1 and name "RV001234.007". Right(...,3) keeps
                        ' the last three digits when caixa has more than three. The folder is
                        ' AppPath\LOGS plus the date as ddMMyy.
                        If Reg.tipo_recriar = 2 Then 'RV
                            Arquivo = AppPath & "\LOGS\" & Format(Convert.ToDateTime(Reg.data), "ddMMyy")
                            Result = clsPluginDLL.RecriarRV(False, CDate(Reg.data).ToString("yyyy-MM-dd"), CDate(Reg.data).ToString("yyyy-MM-dd"), CLng(If(nf > 0, nf, rv)), , If(nf > 0, 2, 1), Reg.serie, False, Reg.caixa, False, True, "", False, strRetornoRV, rv)
                            TipoArq = "RV" & Format(Convert.ToInt64(rv), "000000") & "." & Right(Reg.caixa.ToString("000"), 3)
                        ElseIf Reg.tipo_recriar = 3 Then 'TF
                            Arquivo = AppPath & "\LOGS\" & Format(Convert.ToDateTime(Reg.data), "ddMMyy")
                            Result = clsPluginDLL.RecriarTF(False, CDate(Reg.data).ToString("yyyy-MM-dd"), CDate(Reg.data).ToString("yyyy-MM-dd"), CLng(If(nf > 0, nf, rv)), , If(nf > 0, 2, 1), Reg.serie, , Reg.caixa, False, strRetornoRV, rv)
                            TipoArq = "TF" & Format(Convert.ToInt64(rv), "000000") & "." & Right(Reg.caixa.ToString("000"), 3)
                        ElseIf Reg.tipo_recriar = 1 Then 'XML
                            ' With no NFCe number, num_nfce is looked up in the mpcfe table of
                            ' cfe.db3 by nrv = rv. The result is used only if it is non-empty and
                            ' numeric.
                            If nf <= 0 Then
                                Dim clsPlugin As New clsPlugin
                                Dim numNfce As Object = clsPlugin.LerNomePDV("mpcfe", "nrv = " & CLng(rv), "num_nfce", "cfe.db3", "cfe.db3", "")
                                CriarLog("numNfce encontrado para recriação: " & numNfce, "RecriarArquivo", "Recriar", False, False, False)
                                If Not String.IsNullOrEmpty(numNfce) AndAlso IsNumeric(numNfce) Then
                                    nf = numNfce
                                End If
                            End If

                            CriarLog("numeroXML para recriação: " & nf, "RecriarArquivo", "Recriar", False, False, False)
                            Result = clsPluginDLL.RecriarXML(CLng(If(nf > 0, nf, rv)), Reg.serie, , True, True, "", 0, False, True, "", CLng(If(nf > 0, 2, 1)), CDate(Reg.data).ToString("yyyy-MM-dd"), False, CDate(Reg.data).ToString("yyyy-MM-dd"), "", "", Arquivo, Reg.caixa, False, "", TipoArq, strRetornoRV)
                        Else
                            ' Clearing the path makes the file check below fail, so the record
                            ' ends as an error with this situacao; it is still sent through
                            ' Processar.
                            Arquivo = ""
                            TipoArq = ""
                            Reg.status = TypeStatus.retRecriar_Erro
                            Reg.situacao = "Tipo de Arquivo inválido: " & Reg.tipo_recriar & ", não será recriado."
                        End If

                        CriarLog("Finalizado chamada de recriar. Registro data: " & Convert.ToDateTime(Reg.data).ToString("yyyy-MM-dd") & " / caixa: " & Reg.caixa & " / serie: " & Reg.serie & " NF: " & nf & " / RV: " & rv & " / Tipo_recriar: " & Reg.tipo_recriar, "RecriarArquivo", "Recriar", False, False, False)
                        Reg.rv = rv
                        Reg.numeroNFCe = nf

                        ' Runs after every record that reaches this point, whether or not the
                        ' recreation succeeded.
                        clsPluginDLL.LimparFidelidade()
                        CriarLog("Dados Fidelidade Limpo após recriar arquivo", "RecriarArquivo", "Recriar", False, False, False)

                        ' A message returned by the plugin replaces situacao. A successful result
                        ' then overwrites it with the fixed success text.
                        If Not String.IsNullOrEmpty(strRetornoRV) Then
                            Reg.situacao = strRetornoRV
                        End If

                        If Result Then
                            Reg.status = TypeStatus.retRecriar_Sucesso
                            Reg.situacao = "Arquivo recriado com sucesso"
                            CriarLog("Registro recriado. Será verificado se arquivo existe no caminho: " & Arquivo & "\" & TipoArq, "RecriarArquivo", "Recriar", False, False, False)
                        Else
                            Reg.status = TypeStatus.retRecriar_Erro
                            CriarLog("Registro não recriado, situacao: " & Reg.situacao & ". Será verificado se arquivo existe no caminho: " & Arquivo & "\" & TipoArq, "RecriarArquivo", "Recriar", False, False, False)
                        End If

                        ' The file check overrides Result. True with a missing or empty file ends
                        ' as an error, and False with a non-empty file ends as success. Lines are
                        ' joined with vbCr into the text sent by Processar.
                        If System.IO.File.Exists(Arquivo & "\" & TipoArq) Then
                            Dim retorno() As String = System.IO.File.ReadAllLines(Arquivo & "\" & TipoArq, System.Text.Encoding.UTF8)

                            If retorno.Length > 0 Then
                                For Each linha As String In retorno
                                    strRetornoNFCe &= If(String.IsNullOrEmpty(strRetornoNFCe), "", vbCr) & linha
                                Next
                            End If

                            If Not String.IsNullOrEmpty(strRetornoNFCe) Then
                                CriarLog("Arquivo localizado com sucesso no caminho informado, e será enviado ao CydeRo", "RecriarArquivo", "Recriar", False, False, False)
                                Reg.status = TypeStatus.retRecriar_Sucesso
                            Else
                                Reg.status = TypeStatus.retRecriar_Erro
                                CriarLog("Arquivo vazio ou não localizado no caminho informado. Não será enviado ao CydeRo", "RecriarArquivo", "Recriar", False, False, False)
                            End If
                        Else
                            Reg.status = TypeStatus.retRecriar_Erro
                            CriarLog("Arquivo não localizado no caminho informado. Não será enviado ao CydeRo", "RecriarArquivo", "Recriar", False, False, False)
                        End If

                    Catch ex As Exception
                        ' An error affects only this record: it is marked as an error and the loop
                        ' goes on to the next one.
                        CriarLog("Erro ao Recriar Arquivo XML: " & Reg.numeroNFCe & " RV: " & Reg.rv & " data: " & Reg.data & " Erro: " & ex.Message & " / " & ex.StackTrace, "RecriarArquivo", "Recriar", False, True, False)
                        Reg.status = TypeStatus.retRecriar_Erro
                        Reg.situacao = "Erro: " & ex.Message & " -- " & ex.StackTrace
                    End Try

                    ' Runs for every record, including failed ones, so contador equals the number
                    ' of records sent and is the count given to Finalizar.
                    Processar(Reg, strRetornoNFCe, TipoArq)
                    contador += 1
                Next

                CriarLog("Finalizou recriação de arquivos do CydeRo", "RecriarArquivo", "Recriar", False, False, False)

                Finalizar(contador)
            End If
        Catch ex As Exception
            CriarLog("Erro: " & ex.Message & " / " & ex.StackTrace, "RecriarArquivo", "Recriar", False, True, False)
        End Try
    End Sub
    ''' <summary>
    ''' No return type is declared, so the result is an Object: the service's result, or False after
    ''' logging an exception.
    ''' </summary>
    Public Function Finalizar(ByVal qtdRegistros As Long)
        Try
            Dim web As New clsWsPDV

            Return web.RecriarArquivo_Finalizar(qtdRegistros)

        Catch ex As Exception
            CriarLog("Erro: " & ex.Message & " / " & ex.StackTrace, "RecriarArquivo", "Finalizar", False, True, False)
            Return False
        End Try
    End Function

End Class
End Namespace
