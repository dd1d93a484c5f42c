Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Net

''' <summary>
''' Reads the current time from the public NTP pool and logs every address it tries.
''' </summary>
Public Class clsDateTime

    ''' <summary>
    ''' Uses the first pool address that answers and returns its time as local time. If no
    ''' address passes the check or answers, it returns the default DateTime (year 1), so
    ''' callers must test for it. A DNS failure is logged and rethrown.
    ''' </summary>
    Public Function GetNetworkTime() As DateTime

        Dim dtRet As New DateTime
        Try
            ' Cria uma simples consulta de NTP. Um nono de 0x1B, e 47 zeros.
            Dim ntpData(47) As [Byte]
            ' The first byte 0x1B sets NTP version 3 and mode 3 (client). The other 47 bytes
            ' stay zero.
            ntpData(0) = &H1B

            ' obter os endereços IP da URL pool.ntp.br
            Dim addresses As IPAddress() = Dns.GetHostEntry("pool.ntp.br").AddressList

            ' Inicializa o ponto final
            Dim ipEndPoint As Object = Nothing
            If addresses IsNot Nothing Then
                For Each sIP As IPAddress In addresses
                    Try
                        'Verificar se o endereço IP é válido
                        CriarArquivoLog("IP NTP: " & sIP.ToString, "GetNetWorkTime", NameOf(clsDateTime), False, False, False)
                        If Len(sIP.ToString) > 6 And IsAddressValid(sIP.ToString) Then
                            'Associar com o endereço e porta 123
                            ipEndPoint = New IPEndPoint(sIP, 123)
                            CriarArquivoLog("IP NTP escolhido: " & sIP.ToString, "GetNetWorkTime", NameOf(clsDateTime), False, False, False)
                            If ipEndPoint IsNot Nothing Then
                                ' Cria um soquete UDP
                                Using soquete As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)

                                ' conecta no servidor
                                soquete.Connect(ipEndPoint)

                                ' envia solicitação de NTP e receber resposta
                                '' Define um tempo limite, por exemplo 3 secs.
                                soquete.ReceiveTimeout = 3000
                                soquete.Send(ntpData)
                                ' The reply overwrites the same 48-byte buffer. After 3000 ms
                                ' with no reply this throws, and the catch below moves on to
                                ' the next address.
                                soquete.Receive(ntpData)
                                soquete.Close()
                                End Using

                                ' Oitavo cuidados, extrair duas valores de 4-byte da resposta de NTP
                                ' e converter a partir do formato do pacote de rede (big-endian) diretamente para o formato de host (pequena ou grande endian, dependendo da arquitetura)
                                Dim milisegundos As ULong = BitConverter.ToUInt32(ntpData, 40)
                                Dim fracao As ULong = BitConverter.ToUInt32(ntpData, 44)

                                ' Convertar Network Byte Order para "host byte order", lembrando que NTP é big endian
                                milisegundos = SwapEndianness(milisegundos)
                                fracao = SwapEndianness(fracao)

                                ' Converter tudo para milisegundos
                                ' Perdemos precisão, mas vamos aceitá-la com a finalidade de apresentar
                                Dim dValorSegundos As Decimal = (CType(milisegundos, [Decimal]) * 1000) + (fracao * 1000 / CType(&H100000000L, [Decimal]))

                                ' Cronometro do NTP começa em 1900
                                Dim networkDateTime As New DateTime(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc)

                                ' veio em milisegundos desde 1/1/1900 GMT
                                Dim dteRetGMT As DateTime = networkDateTime.AddMilliseconds(Convert.ToInt64(dValorSegundos))

                                ' Converter do tempo universal coordenado para a hora local do computador
                                dtRet = dteRetGMT.ToLocalTime()
                                ' Stop at the first address that answered.
                                Exit For
                            End If
                        End If
                    Catch ex As Exception
                        ' A failure on one address is logged and the loop tries the next.
                        CriarArquivoLog("Não foi possível conectar ao IP " & sIP.ToString & " / Retorno: " & ex.Message, "GetNetWorkTime", NameOf(clsDateTime), False, False, False)
                    End Try
                Next
            End If
        Catch ex As Exception
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "GetNetWorkTime", NameOf(clsDateTime), False, False, False)
            Throw
        End Try
        Return dtRet

    End Function

    'Converter um Integer a partir da ordem bytes network (big-endian) para bytes host (ou vice-versa)
    Private Shared Function SwapEndianness(ByVal x As UInt64) As UInt32
        ' Only the low 32 bits are used; higher bits are dropped. Example: 0x11223344 becomes
        ' 0x44332211.
        Return CType(((x And &HFF) << 24) + ((x And &HFF00) << 8) + ((x And &HFF0000) >> 8) + ((x And &HFF000000UL) >> 24), UInteger)
    End Function

    ''' <summary>
    ''' Accepts only text with exactly three dots that IPAddress.TryParse also accepts.
    ''' </summary>
    Public Function IsAddressValid(addrString As String) As Boolean
        ' Inicializar de saída IPaadress para nulo
        Dim address As IPAddress = Nothing

        ' Nós precisamos de ter pontos. Se o formato não estiver correta ou se formato for coolon.
        If CountCharacter(addrString, "."c) <> 3 Then

            Return False
        End If

        ' Vamos analisar e confirmar.
        Return IPAddress.TryParse(addrString, address)
    End Function

    Public Function CountCharacter(ByVal value As String, ByVal ch As Char) As Integer
        ' Throws if value is Nothing.
        Return value.Where(Function(c As Char) c = ch).Count()
    End Function

End Class
