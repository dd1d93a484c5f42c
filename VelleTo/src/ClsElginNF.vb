<ComClass()>
Public Class ClsElginNF

    Private resultado As Long
    Private intPortID As Integer
    Private sModeloIF As String
    Private lVelocidadeImpressora As Long

    ''' <summary>
    ''' Stores the port number, model and speed for later IniciaPortaElgin calls. It returns True
    ''' only when every step completes; the exact name "USB" and conversion failures leave the
    ''' result unset.
    ''' </summary>
    Public Function ConexaoElgin(ByVal sPorta As String, ByVal VelocidadeImpressora As Long, ByVal ModeloIF As Integer)
        Try
            Dim strPortaNumero As String

            'DETERMINA AS CONFIGURAÇÕES DA IMPRESSORA ELGIN NF

            If sPorta = "USB" Then
                Exit Function
            End If
            'DETERMINA A PORTA DA IMPRESSORA
            If Mid(sPorta, 1, 3) = "COM" Or Mid(sPorta, 1, 3) = "USB" Then
                ' The prefix is stripped and the rest converted, so "COM3" gives 3. A non-numeric
                ' remainder throws, which is caught.
                strPortaNumero = Mid(sPorta, 4, Len(sPorta) - 3)
                intPortID = strPortaNumero
            Else
                strPortaNumero = sPorta
                ' Any other name keeps only its last character, so "LPT2" gives 2. A non-digit
                ' last character gives 0.
                intPortID = Val(Microsoft.VisualBasic.Right(strPortaNumero, 1))
            End If

            'DETERMINA O MODELO DA IMPRESSORA ELGIN NF
            If ModeloIF = 0 Then
                sModeloIF = "I9"
            Else
                sModeloIF = "I7"
            End If

            'DETERMINA A VELOCIDADE DA IMPRESSORA ELGIN NF
            lVelocidadeImpressora = VelocidadeImpressora

            ConexaoElgin = True
        Catch ex As Exception
        End Try
    End Function

    Public Function IniciaPortaElgin() As Long
        Try
            Dim strPorta As String
            'ROTINA PARA ABRIR A COMUNICAÇÃO COM A PORTA DA IMPRESSORA ELGIN I9

            strPorta = "COM" & intPortID
            ' The port name is rebuilt from the stored number, so ConexaoElgin must have run
            ' first.
            resultado = mdlElginNF.AbreConexaoImpressora(2, "I9", strPorta, lVelocidadeImpressora)
            IniciaPortaElgin = resultado
        Catch ex As Exception
            IniciaPortaElgin = -1
        End Try
    End Function

    Public Function FechaPortaElgin() As Long
        Try
            'ROTINA PARA FECHAR A COMUNICAÇÃO COM A PORTA DA IMPRESSORA ELGIN

            FechaPortaElgin = mdlElginNF.FechaConexaoImpressora()
        Catch ex As Exception
            FechaPortaElgin = -1
        End Try
    End Function

    Public Function FormataTXElgin(ByVal strData As String, ByVal iTipoLetra As Integer, ByVal iItalico As Integer, ByVal iSublinhado As Integer, ByVal iExpand As Integer, ByVal iEnfat As Integer) As Long
        Try
            resultado = mdlElginNF.ImpressaoTexto(strData, 0L, iTipoLetra, iExpand)
            FormataTXElgin = resultado
        Catch ex As Exception
            FormataTXElgin = -1
        End Try
    End Function

    Public Function AcionaGuilhotinaElgin() As Long
        Try
            'ROTINA PARA CORTAR O PAPEL
            If mdlElginNF.Corte(5) = 0 Then
                AcionaGuilhotinaElgin = 1
            Else
                AcionaGuilhotinaElgin = 0
            End If
        Catch ex As Exception
        End Try
    End Function

    Public Function AbreGaveta() As Long
        Dim cont As Int32

        Try
            Dim lRetorno As Long = 1
            ' This makes at most two close-and-reopen attempts (cont 0 and 1). If the second
            ' reopen also fails, the function exits with 0 and never pulsing the drawer.
            While lRetorno <> 0 And cont <= 1
                ' Each step waits 100 ms so the port is not reopened straight after closing.
                System.Threading.Thread.Sleep(100)
                lRetorno = FechaPortaElgin()
                System.Threading.Thread.Sleep(100)
                lRetorno = IniciaPortaElgin()
                If lRetorno <> 0 And cont = 1 Then
                    Exit Function
                End If
                cont = cont + 1
            End While

            resultado = mdlElginNF.AbreGavetaElgin()
            Select Case resultado
                Case 0
                    AbreGaveta = 1
                Case Else
                    AbreGaveta = 0
            End Select
            System.Threading.Thread.Sleep(100)
            ' The port is closed afterwards, so every drawer call starts by reopening it.
            FechaPortaElgin()
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Reopens the port without checking the result, then reads status 5 and maps each code to 0 or
    ''' 1. Codes not listed (for example 6) leave 0.
    ''' </summary>
    Public Function Status_Gaveta() As Integer
        Try
            System.Threading.Thread.Sleep(100)
            'ROTINA PARA RETORNAR O STATUS DA GAVETA ACOPLADA NA IMPRESSORA
            FechaPortaElgin()
            System.Threading.Thread.Sleep(100)
            IniciaPortaElgin()

            resultado = mdlElginNF.StatusImpressora(5)

            Select Case resultado
                Case 0  'Gaveta fechada e sem problemas
                    Status_Gaveta = 0
                Case 1 'problema com a gaveta
                    Status_Gaveta = 1
                Case 2 'tampa fechada
                    Status_Gaveta = 0
                Case 3 'tampa aberta
                    Status_Gaveta = 1
                Case 4 'Impressora Ocupada
                    Status_Gaveta = 0
                Case 5 'Aguardando comando
                    Status_Gaveta = 1
                Case 7 ' Encontra-se em modo linha
                    Status_Gaveta = 1
                Case 12 ' Nunhum erro informado
                    Status_Gaveta = 0
                Case 13 'Erro na leitura do ID da gaveta (n/a)
                    Status_Gaveta = 1
            End Select

            System.Threading.Thread.Sleep(100)
            FechaPortaElgin()
        Catch ex As Exception
            Status_Gaveta = 1
        End Try

    End Function
End Class
