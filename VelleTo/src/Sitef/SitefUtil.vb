' Runs one continuation step of an interactive SiTef transaction on a background thread, and gives
' up after about fifteen seconds. The caller's ByRef values are copied into shared variables,
' which the worker passes to trContinuaFuncaoSitefInterativo. The worker sets
' SitefComandoExecutado when it ends, and the caller polls for that flag once per second. In its
' Finally block the caller copies the shared values back into its ByRef parameters and returns
' RetornoSitef.
Imports System.Threading

Namespace Sitef
Public Class SitefUtil
    Public Function ExecutarContinuaFuncaoSiTefInterativo(ByVal ClsTefDedicado_ As Object, ByRef ProximoComando_ As Int64, ByRef TipoCampo_ As Int64, ByRef TamanhoMinimo_ As Integer, ByRef TamanhoMaximo_ As Integer, ByRef Buffer_ As String, ByVal TamanhoMaximoBuffer_ As Int64, ByRef Continua_ As String) As Int64
        Dim RetornoSitef_ As Int64
        Dim Contador As Integer = 0
        Try
            Dim Objetos As New List(Of Object)

            ' The flag is reset before the start, so the loop waits for this run's worker and not
            ' a finished flag left over from an earlier call.
            SitefComandoExecutado = False

            CriarLog("Iniciando rotina para continuar funcao sitef interativo", "SitefUtil", "ExecutarContinuaFuncaoSiTefInterativo", False, False, False)

            ClsTefDedicado = ClsTefDedicado_
            ProximoComando = ProximoComando_
            TipoCampo = TipoCampo_
            Buffer = Buffer_
            Continua = Continua_
            TamanhoMinimo = TamanhoMinimo_
            TamanhoMaximo = TamanhoMaximo_

            RetornoSitef = -2 'Colocado antes para garantir que caso a thread demore muito a executar, o loop não seja efetuado uma unica vez

            ' The worker ignores the empty Objetos list it is given; all of its data moves through
            ' the shared variables.
            trSitef = New Threading.Thread(AddressOf Th_ExecutarContinuaFuncaoSiTefInterativo)
            trSitef.Priority = Threading.ThreadPriority.Highest
            trSitef.IsBackground = True

            trSitef.Start(Objetos)

            While RetornoSitef = -2 Or Not SitefComandoExecutado
                ' Checked before each one-second sleep, which allows 15 sleeps. After a timeout
                ' the worker is aborted below.
                If Contador >= 15 Then
                    CriarLog("Timeout excedido, rotina será abortada", "SitefUtil", "ExecutarContinuaFuncaoSiTefInterativo", False, False, False)
                    ' A timeout gives the same -999 as an exception in the worker, so the return
                    ' value alone does not tell them apart.
                    RetornoSitef = -999

                    Exit While
                End If

                Contador = Contador + 1

                Thread.Sleep(1000)

                CriarLog("1 segundo passou. Contagem: " & Contador, "SitefUtil", "ExecutarContinuaFuncaoSiTefInterativo", False, False, False)
            End While

            ' The thread is aborted only if the worker has not set its flag.
            If Not SitefComandoExecutado Then trSitef.Abort()

        Catch ex As Exception
            ' The error is logged and not rethrown, and the Finally block still copies the values
            ' back.
            CriarLog("Erro: " & ex.Message & " / " & ex.StackTrace, "SitefUtil", "ExecutarContinuaFuncaoSiTefInterativo", False, True, False)
        Finally
            ' The values are copied back even after a timeout or an error, so the caller receives
            ' whatever the shared variables hold at that point.
            ProximoComando_ = ProximoComando
            TipoCampo_ = TipoCampo
            Buffer_ = Buffer
            Continua_ = Continua
            TamanhoMinimo_ = TamanhoMinimo
            TamanhoMaximo_ = TamanhoMaximo

            RetornoSitef_ = RetornoSitef

            CriarLog("Executou toda a funcionalidade de continuafuncaoSitefInterativo. RetornoSitef = " & RetornoSitef_ & " ProximoComando = " & ProximoComando_ & " TipoCampo = " & TipoCampo_ & " Continua = " & Continua_, "SitefUtil", "ExecutarContinuaFuncaoSitefInterativo", False, False, False)
        End Try

        Return RetornoSitef_
    End Function

    Private Sub Th_ExecutarContinuaFuncaoSiTefInterativo(ByVal parametros As Object)
        Try
            CriarLog("Iniciando chamada TefDedicado", "SitefUtil", "Th_ExecutarContinuaFuncaoSiTefInterativo", False, False, False)

            ' The shared variables are passed as the arguments, so the caller's Finally block
            ' reads whatever values they hold after this call.
            RetornoSitef = ClsTefDedicado.trContinuaFuncaoSitefInterativo(ProximoComando, TipoCampo, TamanhoMinimo, TamanhoMaximo, Buffer, Continua)

            CriarLog("Finalizou chamada TefDedicado. RetornoSitef = " & RetornoSitef & " ProximoComando = " & ProximoComando & " TipoCampo = " & TipoCampo & " Continua = " & Continua, "SitefUtil", "Th_ExecutarContinuaFuncaoSiTefInterativo", False, False, False)
        Catch ex As Exception
            CriarLog("Erro: " & ex.Message & " / " & ex.StackTrace, "SitefUtil", "Th_ExecutarContinuaFuncaoSiTefInterativo", False, True, False)
            RetornoSitef = -999
        Finally
            ' The flag is set in Finally so that the polling loop ends even when the call throws.
            SitefComandoExecutado = True
        End Try
    End Sub

End Class
End Namespace
