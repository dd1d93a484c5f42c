' Exposes a COM-visible wrapper whose methods forward to mdlPrinterIDNF. ImprimirXMLVenda runs the
' module's NFCe XML printing on a separate thread. It then polls the shared iRetTrImp value, which
' is reset to 0 before the start, until it becomes nonzero or about 30 seconds pass. The other
' methods are thin pass-throughs. FormataTX and AbrirGaveta replace the module's result with 1 on
' success and 0 when it throws.
Imports System.Threading
Imports VelleTo.Parameters
Imports System.Xml
Imports System.Runtime.InteropServices

<Microsoft.VisualBasic.ComClass()>
Public Class clsPrinterIDNF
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
    Public Function ImprimirXMLVenda(ByVal strXml As String, ByVal strTextoVias As String, ByVal cPortaImp As String, ByVal iTpAmb As Integer, Optional bReduzido As Boolean = False, Optional versao_layout As String = "3.10") As Integer
        Try


            ' The arguments travel to the thread as one List(Of String) in a fixed order, so
            ' iTpAmb and bReduzido are converted to text, for example 2 becomes "2" and False
            ' becomes "False".
            Dim t As Thread = New Thread(New ParameterizedThreadStart(AddressOf mdlPrinterIDNF.ImprimirXMLNFCePrinterID))
            'Parametros da t 
            Dim params As Collections.Generic.List(Of String) = New Collections.Generic.List(Of String)
            params.Add(strXml)
            params.Add(strTextoVias)
            params.Add(cPortaImp)
            params.Add(iTpAmb)
            params.Add(bReduzido)
            params.Add(versao_layout)

            ' Must be reset before Start, so that a value left by an earlier print is not taken as
            ' this print's result.
            iRetTrImp = 0
            t.Start(params)
            Dim i As Integer
            While iRetTrImp = 0
                ' The counter starts at 0 and each pass sleeps one second. If the result is still
                ' zero on the 31st check, after about 30 seconds, it becomes the timeout code 9
                ' and the thread is aborted below.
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
                t.Abort()
            End If

            ImprimirXMLVenda = iRetTrImp
        Catch ex As Exception
            ' Any exception shows a message box and returns 0, the same value as an unset result.
            MsgBox(ex.Message)
            ImprimirXMLVenda = 0
        End Try
    End Function


    'Metodos da impressora

    Public Function AbrirPorta() As Integer
        AbrirPorta = mdlPrinterIDNF.AbrirPorta("")
    End Function

    Public Function FecharPorta() As Integer
        FecharPorta = mdlPrinterIDNF.FecharPorta()
    End Function

    Public Function ImprimirTexto(strTexto) As Integer
        ImprimirTexto = mdlPrinterIDNF.ImprimirTexto(strTexto)
    End Function

    Public Function AcionarGuilhotina() As Integer
        AcionarGuilhotina = mdlPrinterIDNF.AcionarGuilhotina()
    End Function

    Public Function Status_gaveta() As Integer
        Status_gaveta = mdlPrinterIDNF.Status_gaveta()
    End Function

    Public Function ImprimirCodigoQR(dados As String)
        ImprimirCodigoQR = mdlPrinterIDNF.ImprimirCodigoQR(dados)
    End Function

    Public Function FormataTX(Texto As String, TpoLtra As Integer, Italic As Integer, Sublin As Integer, Expand As Integer, Enfat As Integer) As Integer
        Try
            mdlPrinterIDNF.FormataTX(Texto, TpoLtra, Italic, Sublin, Expand, Enfat)
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function AbrirGaveta(QtdPinagem As Integer)
        Try
            mdlPrinterIDNF.AbrirGaveta(QtdPinagem)
            AbrirGaveta = 1
        Catch ex As Exception
            AbrirGaveta = 0
        End Try
    End Function

#End Region

End Class
