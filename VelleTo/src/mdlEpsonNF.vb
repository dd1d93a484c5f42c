' Declares the native entry points of InterfaceEpsonNF.dll (port control, text and barcode output,
' cash drawer, NFCe emission, SAT receipt printing) and runs one SAT print job.
' ImprimirXMLSATEpson takes a list of four strings and writes the first one as XML to
' satImptemp.xml under AppPath. It then reopens the requested port, passes that file's path to the
' SAT sale or cancellation print call, and closes the port again. The result is not returned; it
' is stored in the shared iRetTrImp, so that variable is the only place a caller can read it. Each
' job overwrites the file the previous job left.
Imports System.IO
Imports System.Text
Imports LinearEstruturaXML
Imports System.Threading.Thread
Imports System.Windows.Forms
Imports CyteDor.Legacy_Commons
Imports CyteDor.Legacy_Commons.permissoes_Commons
Imports CyteDor.Legacy_Commons.Notas_Commons
Imports CyteDor.Legacy_Commons.Produtos_Commons

''' <summary>
''' Members sit at module scope, so the rest of the project calls them without qualification. A
''' Declare with no access modifier is Public, which is why the statements from Le_Status_Slip
''' onward can be reached outside this module while the ones above it cannot.
''' </summary>
Module mdlEpsonNF

    '   Funções
    Private Declare Function ConfiguraTaxaSerial Lib "InterfaceEpsonNF.dll" (ByVal dwTaxa As Integer) As Integer
    ''' <summary>
    ''' ImprimirXMLSATEpson treats a 0 from IniciaPorta as failure to open the named port.
    ''' </summary>
    Private Declare Function IniciaPorta Lib "InterfaceEpsonNF.dll" (ByVal pszPorta As String) As Integer
    ''' <summary>
    ''' FechaPorta takes no port name, so it acts on whatever port the library currently holds.
    ''' </summary>
    Private Declare Function FechaPorta Lib "InterfaceEpsonNF.dll" () As Integer
    Private Declare Function ImprimeTexto Lib "InterfaceEpsonNF.dll" (ByVal psztexto As String) As Integer
    Private Declare Function ImprimeTextoTag Lib "InterfaceEpsonNF.dll" (ByVal psztexto As String) As Integer
    ''' <summary>
    ''' Each style option is passed as its own Integer after the text, not packed into one flag
    ''' value.
    ''' </summary>
    Private Declare Function FormataTX Lib "InterfaceEpsonNF.dll" (ByVal psztexto As String, ByVal dwTipoLetra As Integer, ByVal dwItalico As Integer, ByVal dwSublinhado As Integer, ByVal dwExpandido As Integer, ByVal dwEnfatizado As Integer) As Integer
    Private Declare Function AcionaGuilhotina Lib "InterfaceEpsonNF.dll" (ByVal dwTipoCorte As Integer) As Integer
    ''' <summary>
    ''' The command's length is passed separately from the string, so it must match what the caller
    ''' actually wants sent.
    ''' </summary>
    Private Declare Function ComandoTX Lib "InterfaceEpsonNF.dll" (ByVal pszComando As String, ByVal dwTamanho As Integer) As Integer
    Private Declare Function Le_Status Lib "InterfaceEpsonNF.dll" () As Integer
    Private Declare Function Le_Status_Gaveta Lib "InterfaceEpsonNF.dll" () As Integer
    Private Declare Function ConfiguraCodigoBarras Lib "InterfaceEpsonNF.dll" (ByVal dwAltura As Integer, ByVal dwLargura As Integer, ByVal dwHRI As Integer, ByVal dwFonte As Integer, ByVal dwMargem As Integer) As Integer
    Private Declare Function ImprimeCodigoBarrasCODABAR Lib "InterfaceEpsonNF.dll" (ByVal pszCodigo As String) As Integer
    Private Declare Function ImprimeCodigoBarrasCODE128 Lib "InterfaceEpsonNF.dll" (ByVal pszCodigo As String) As Integer
    Private Declare Function ImprimeCodigoBarrasCODE39 Lib "InterfaceEpsonNF.dll" (ByVal pszCodigo As String) As Integer
    Private Declare Function ImprimeCodigoBarrasCODE93 Lib "InterfaceEpsonNF.dll" (ByVal pszCodigo As String) As Integer
    Private Declare Function ImprimeCodigoBarrasEAN13 Lib "InterfaceEpsonNF.dll" (ByVal pszCodigo As String) As Integer
    Private Declare Function ImprimeCodigoBarrasEAN8 Lib "InterfaceEpsonNF.dll" (ByVal pszCodigo As String) As Integer
    Private Declare Function ImprimeCodigoBarrasITF Lib "InterfaceEpsonNF.dll" (ByVal pszCodigo As String) As Integer
    Private Declare Function ImprimeCodigoBarrasUPCA Lib "InterfaceEpsonNF.dll" (ByVal pszCodigo As String) As Integer
    Private Declare Function ImprimeCodigoBarrasUPCE Lib "InterfaceEpsonNF.dll" (ByVal pszCodigo As String) As Integer
    ''' <summary>
    ''' PDF417 and QR Code take their numeric settings before the data string, unlike the
    ''' one-argument barcode calls above.
    ''' </summary>
    Private Declare Function ImprimeCodigoBarrasPDF417 Lib "InterfaceEpsonNF.dll" (ByVal dwCorrecao As Integer, ByVal dwAltura As Integer, ByVal dwLargura As Integer, ByVal dwColunas As Integer, ByVal pszCodigo As String) As Integer
    Private Declare Function ImprimeCodigoQRCODE Lib "InterfaceEpsonNF.dll" (ByVal dwRestauracao As Integer, ByVal dwModulo As Integer, ByVal dwTipo As Integer, ByVal dwVersao As Integer, ByVal dwModo As Integer, ByVal pszCodigo As String) As Integer
    Private Declare Function GerarQRCodeArquivo Lib "InterfaceEpsonNF.dll" (ByVal pszFileName As String, ByVal pszDados As String) As Integer
    Private Declare Function ImprimeBmpEspecial Lib "InterfaceEpsonNF.dll" (ByVal pszFileName As String, ByVal dwX As Integer, ByVal dwY As Integer, ByVal dwAngulo As Integer) As Integer
    Private Declare Function Habilita_Log Lib "InterfaceEpsonNF.dll" (ByVal dwEstado As Integer, ByVal pszCaminho As String) As Integer
    Private Declare Function ImprimeCheque Lib "InterfaceEpsonNF.dll" (ByVal szIndice As String, ByVal szValor As String, ByVal szData As String, ByVal szPara As String, ByVal szCidade As String, ByVal szAdicional As String) As Integer
    Private Declare Function ImprimeAutenticacao Lib "InterfaceEpsonNF.dll" (ByVal pszPosX As String, ByVal pszPosY As String, ByVal pszLinhaTexto As String) As Integer
    Private Declare Function LeMICR Lib "InterfaceEpsonNF.dll" (ByVal pszCodigo As String) As Integer
    Private Declare Function LeModelo Lib "InterfaceEpsonNF.dll" (ByVal pszModelo As String) As Integer
    ''' <summary>
    ''' Le_Status_Slip and the Declare statements after it have no modifier and are therefore
    ''' Public.
    ''' </summary>
    Declare Function Le_Status_Slip Lib "InterfaceEpsonNF.dll" (ByVal pszFlags As String) As Integer


    '   Funções para a utilização da Gaveta de Dinheiro
    Declare Function AcionaGaveta Lib "InterfaceEpsonNF.dll" () As Integer

    ' Funções para a utilização da NFCe
    Declare Function EPSON_NFCe_Imprimir Lib "InterfaceEpsonNF.dll" (ByVal szXML As String, ByVal szTipo As String) As Integer
    ''' <summary>
    ''' Despite the parameter name, ImprimirXMLSATEpson passes a file path here, not XML text, and
    ''' uses "C" as szTipo.
    ''' </summary>
    Declare Function EPSON_SAT_Imprimir Lib "InterfaceEpsonNF.dll" (ByVal szXML As String, ByVal szTipo As String) As Integer
    ''' <summary>
    ''' ImprimirXMLSATEpson passes a file path as szXML, an empty string as szQRCodeVenda, and "S"
    ''' or "N" as szTeste.
    ''' </summary>
    Declare Function EPSON_SAT_Imprimir_Cancelamento Lib "InterfaceEpsonNF.dll" (ByVal szXML As String, ByVal szQRCodeVenda As String, ByVal szTeste As String) As Integer

#Region "Funções para emissão da NFCe"

    ''' <summary>
    ''' Takes the consumer's identification and address as nine strings.
    ''' </summary>
    Declare Function EPSON_NFCe_Abrir Lib "InterfaceEpsonNF.dll" (ByVal szCPF As String, ByVal szNome As String, ByVal szEndereco As String, ByVal szNumero As String, ByVal szBairro As String, ByVal szCodMunicipio As String, ByVal szMunicipio As String, ByVal szUF As String, ByVal szCep As String) As Integer
    ''' <summary>
    ''' Same nine arguments as EPSON_NFCe_Abrir, plus szNum and szSerie at the end.
    ''' </summary>
    Declare Function EPSON_NFCe_AbrirEX Lib "InterfaceEpsonNF.dll" (ByVal szCPF As String, ByVal szNome As String, ByVal szEndereco As String, ByVal szNumero As String, ByVal szBairro As String, ByVal szCodMunicipio As String, ByVal szMunicipio As String, ByVal szUF As String,
                                                                   ByVal szCep As String, ByVal szNum As String, ByVal szSerie As String) As Integer
    ''' <summary>
    ''' Quantity and unit price are passed as strings, each with its own string count of decimal
    ''' places next to it.
    ''' </summary>
    Declare Function EPSON_NFCe_Vender_Item Lib "InterfaceEpsonNF.dll" (ByVal szCodigo As String, ByVal szDescricao As String, ByVal szQuantidade As String,
                                                               ByVal szCasasDecimaisQuantidade As String, ByVal szUnidadeDeMedida As String,
                                                               ByVal szPrecoUnidade As String, ByVal szCasasDecimaisPreco As String,
                                                               ByVal szAliquotas As String) As Integer
    ''' <summary>
    ''' Same leading arguments as EPSON_NFCe_Vender_Item, followed by NCM, CST, PIS, COFINS and
    ''' CFOP.
    ''' </summary>
    Declare Function EPSON_NFCe_Vender_ItemEX Lib "InterfaceEpsonNF.dll" (ByVal szCodigo As String, ByVal szDescricao As String, ByVal szQuantidade As String,
                                                              ByVal szCasasDecimaisQuantidade As String, ByVal szUnidadeDeMedida As String,
                                                              ByVal szPrecoUnidade As String, ByVal szCasasDecimaisPreco As String,
                                                              ByVal szAliquotas As String, ByVal szNCM As String,
                                                              ByVal szCST As String, ByVal szPIS As String, ByVal szCOFINS As String, ByVal szCFOP As String) As Integer
    Declare Function EPSON_NFCe_Desconto_Acrescimo_Item Lib "InterfaceEpsonNF.dll" (ByVal szNumeroItem As String, ByVal szOperacao As String, ByVal szTipo As String, ByVal szValor As String,
                                                                 ByVal szCasasDecimaisValor As String) As Integer
    Declare Function EPSON_NFCe_Cancelar_Item Lib "InterfaceEpsonNF.dll" (ByVal szNumeroItem As String) As Integer
    Declare Function EPSON_NFCe_Cancelar_Item_Parcial Lib "InterfaceEpsonNF.dll" (ByVal szNumeroItem As String, ByVal szQuantidade As String, ByVal szCasasDecimaisQuantidade As String) As Integer
    Declare Function EPSON_NFCe_Cancelar_Desconto_Acrescimo_Item Lib "InterfaceEpsonNF.dll" (ByVal szNumeroItem As String, ByVal szOperacao As String) As Integer
    Declare Function EPSON_NFCe_Pagamento Lib "InterfaceEpsonNF.dll" (ByVal szFormaPagamento As String, ByVal szValor As String, ByVal szCasasDecimaisValor As String) As Integer
    Declare Function EPSON_NFCe_Estorno_Pagamento Lib "InterfaceEpsonNF.dll" (ByVal szEstornada As String, ByVal szEfetivada As String, ByVal szValor As String, ByVal szCasasDecimaisValor As String) As Integer
    Declare Function EPSON_NFCe_Dados_Consumidor Lib "InterfaceEpsonNF.dll" (ByVal szCPF As String, ByVal szNome As String, ByVal szEndereco As String, ByVal szNumero As String, ByVal szBairro As String, ByVal szCodMunicipio As String, ByVal szMunicipio As String, ByVal szUF As String, ByVal szCep As String, ByVal szEmail As String) As Integer
    Declare Function EPSON_NFCe_Dados_Lei_Imposto Lib "InterfaceEpsonNF.dll" (ByVal szValorMunicipal As String, ByVal szPercMun As String, ByVal szValorEstadual As String, ByVal szPercEst As String, ByVal szValorFederal As String, ByVal szPercFed As String, ByVal szUF As String, ByVal szTabela As String) As Integer
    Declare Function EPSON_NFCe_Dados_Lei_ImpostoEX Lib "InterfaceEpsonNF.dll" (ByVal szMensagem As String) As Integer
    Declare Function EPSON_NFCe_Fechar Lib "InterfaceEpsonNF.dll" (ByVal szImprime As String) As Integer
    Declare Function EPSON_NFCe_Reimprimir Lib "InterfaceEpsonNF.dll" () As Integer
    Declare Function EPSON_NFCe_Cancelar Lib "InterfaceEpsonNF.dll" (ByVal szNumero As String, ByVal szSerie As String, ByVal szChave As String, ByVal szProtocolo As String, ByVal szJustificativa As String) As Integer
    Declare Function EPSON_NFCe_Inutilizar_Numeros Lib "InterfaceEpsonNF.dll" (ByVal szInicial As String, ByVal szFinal As String, ByVal szSerie As String, ByVal szJustificativa As String) As Integer
    Declare Function EPSON_NFCe_Obter_Erro Lib "InterfaceEpsonNF.dll" (ByVal szCodigo As String, ByVal szDescricao As String) As Integer
    Declare Function EPSON_NFCe_Obter_Estado Lib "InterfaceEpsonNF.dll" (ByVal szEstado As String) As Integer
    Declare Function EPSON_NFCe_Verifica_Servidor Lib "InterfaceEpsonNF.dll" (ByVal szEstado As String) As Integer
    Declare Function EPSON_NFCe_Imprimir_Mensagem Lib "InterfaceEpsonNF.dll" (ByVal szMensagem As String) As Integer
    Declare Function EPSON_NFCe_Obter_Informacao Lib "InterfaceEpsonNF.dll" (ByVal szIndice As String, ByVal szInformacao As String) As Integer

#End Region

    ''' <summary>
    ''' Prints a SAT sale or cancellation receipt and reports the outcome through iRetTrImp: 1 once
    ''' printing has succeeded, 9 when the port does not open, the print call fails or anything throws. The Object parameter
    ''' matches the ParameterizedThreadStart signature.
    ''' </summary>
    Public Sub ImprimirXMLSATEpson(ByVal Parametros As Object)
        Try
            ' The implicit narrowing from Object relies on Option Strict Off. If the argument is
            ' Nothing, is not a List(Of String), or has fewer than four entries, the conversion or
            ' indexing throws and the Catch sets 9.
            Dim lst As List(Of String) = Parametros
            Dim strings As String = lst(0)
            ' Conversion from string to Boolean accepts "True"/"False" and numeric text, where "0"
            ' is False. Text such as "yes" throws InvalidCastException and ends in the Catch. The
            ' same rule applies to lst(3).
            Dim bCancel As Boolean = lst(1)
            Dim port As String = lst(2)
            Dim recibo As Boolean = lst(3)
            ' File.Create replaces any existing satImptemp.xml. The Using block closes the file
            ' before the native call opens it by path.
            Using fs As FileStream = File.Create(AppPath & "\satImptemp.xml")
                ' GetBytes returns only the encoded characters. The byte-order-mark flag only
                ' affects GetPreamble, so no BOM is written to the file.
                Dim info As Byte() = New UTF8Encoding(True).GetBytes(strings)
                ' Add some information to the file.
                fs.Write(info, 0, info.Length)
            End Using
            ' Closes any port still held by the library, then waits 300 ms before reopening with
            ' the port from lst(2).
            FechaPorta()
            Sleep(300)
            ' On failure, the job ends with status 9 before any printing is attempted.
            If IniciaPorta(port) = 0 Then
                iRetTrImp = 9
                Exit Sub
            End If
            Dim iRet As Integer
            If Not bCancel Then
                ' A sale uses EPSON_SAT_Imprimir, and a cancellation (bCancel True) uses
                ' EPSON_SAT_Imprimir_Cancelamento. Both read the file just written.
                iRet = EPSON_SAT_Imprimir(AppPath & "\satImptemp.xml", "C")
            Else
                ' IIf evaluates both of its values and returns Object; the selected "S" or "N" is
                ' converted to String for the call.
                iRet = EPSON_SAT_Imprimir_Cancelamento(AppPath & "\satImptemp.xml", "", IIf(recibo, "S", "N"))
            End If
            ' The port is closed as soon as printing returns, on both the success and failure
            ' paths, before iRet is checked.
            FechaPorta()
            ' The print call's return value decides the status: 1 from the library means success.
            If iRet <> 1 Then
                iRetTrImp = 9
                Exit Sub
            End If
            iRetTrImp = 1
        Catch ex As Exception
            ' Any exception from the list unpacking, the file write or the native calls ends the
            ' job with status 9.
            iRetTrImp = 9
        End Try

    End Sub

End Module
