Imports System.Threading
Imports VelleTo.Parameters
Imports System.Runtime.InteropServices

<Microsoft.VisualBasic.ComClass()>
Public Class clsBematechNF

#Region "Propriedades"
    Private iRet As Integer
#End Region

#Region "Métodos"

    ''' <summary>
    ''' Imprimir Documento NFCe no modelo NA via XML
    ''' </summary>
    ''' <param name="strXml">xml de venda da NFCe</param>
    ''' <param name="strTextoVias">Texto de divisão das vias</param>
    ''' <param name="cPortaImp">Porta de conexao com a impressora(LPT1 - COMX)</param>
    ''' <param name="iTpAmb">Tipo de ambiente (1- Produção; 2-Homologação </param>
    ''' <param name="versao_layout">Deve ser definida para impressão com codificação por "CST"(3.1) ou "CSOSN"(4.0) </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ImprimirXMLVenda(ByVal strXml As String, strTextoVias As String, ByVal cPortaImp As String, ByVal iTpAmb As Integer, Optional bReduzido As Boolean = False, Optional versao_layout As String = "4.00", Optional TipoCod_CProd As String = "0") As Integer
        Try


            ' Same pattern as clsPrinterIDNF: the worker thread reports through the shared
            ' iRetTrImp, and this call polls it.
            Dim t As Thread = New Thread(New ParameterizedThreadStart(AddressOf mdlBematechNF.ImprimirXMLNFCeBematech))
            'Parametros da t 
            Dim params As Collections.Generic.List(Of String) = New Collections.Generic.List(Of String)
            ' The worker reads these by position. This variant adds TipoCod_CProd as the seventh
            ' item, and its layout default is "4.00".
            params.Add(strXml)
            params.Add(strTextoVias)
            params.Add(cPortaImp)
            params.Add(iTpAmb)
            params.Add(bReduzido)
            params.Add(versao_layout)
            params.Add(TipoCod_CProd)

            iRetTrImp = 0
            ' 0 means no result yet. Any nonzero value from the worker ends the wait.
            t.Start(params)
            Dim i As Integer
            While iRetTrImp = 0
                ' One check per second. After 30 checks (about 30 seconds) it reports 9.
                If i = 30 Then
                    CriarArquivoLog("TimeOut da thread esgotado. A thread vai ser abortada!", "", "", False, False, False)
                    iRetTrImp = 9
                    Exit While
                End If
                i += 1
                Threading.Thread.Sleep(1000)
            End While

            If iRetTrImp = 9 Then
                CriarArquivoLog("Ocorreu um erro ao tentar conexão com o WS!", "", "", False, False, False)
                ' Only the timeout value 9 triggers the abort.
                t.Abort()
            End If

            ImprimirXMLVenda = iRetTrImp
        Catch ex As Exception
            MsgBox(ex.Message)
            ImprimirXMLVenda = 0
        End Try
    End Function

#End Region

End Class
