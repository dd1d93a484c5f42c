''' <summary>
''' Runs ImprimirXMLSATEpson on a worker thread, passing the XML, cancel flag, printer port and
''' development flag as strings. The shared iRetTrImp value is then polled to read the result.
''' </summary>
<ComClass()>
Public Class clsEpsonNF
    Private iRet As Integer

    Public Function ImprimirXMLSat(strXml As String, bCancel As Boolean, cPortaImp As String, bDesenv As Boolean) As Integer
        Try
            Dim thread As New Threading.Thread(AddressOf ImprimirXMLSATEpson)

            Dim args As New List(Of String)

            args.Add(strXml)
            args.Add(CStr(bCancel))
            args.Add(cPortaImp)
            args.Add(CStr(bDesenv))

            ' This is reset to 0 because the loop below treats any nonzero value as finished.
            iRetTrImp = 0

            ' secund thread'
            thread.Start((args))
            Dim cont As Integer
            ' Checks once per second. After 30 checks with the value still 0, it is set to 9 and
            ' the worker is aborted.
            Do While iRetTrImp = 0
                If cont = 30 Then
                    CriarArquivoLog("TimeOut da thread esgotado. A thread vai ser abortada!", "", "", False, False, False)
                    iRetTrImp = 9
                    Exit Do
                End If
                cont = cont + 1
                Threading.Thread.Sleep(1000)
            Loop

            If iRetTrImp = 9 Then
                CriarArquivoLog("Ocorreu um erro ao tentar conexão com o WS!", "", "", False, False, False)
                ' abort thread'
                thread.Abort()
            End If

            Return iRetTrImp

        Catch ex As Exception
            MsgBox(ex.Message)
            Return 0
        End Try
    End Function
End Class
