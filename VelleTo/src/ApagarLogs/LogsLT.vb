' Deletes `.log` files older than a given number of days from four subfolders under an `lt2`
' directory, and records start, finish and errors through `mdlGeral.CriarArquivoLog`.
' `DeleteFiles` reads the base path and day count from the dictionary, normalizes the path, then
' asks `RetornaSubpasta` for each subfolder name in turn (indexes 1 to 4) and scans it. It returns
' True when the whole pass completes, and False on a blank path or any exception.
Imports System.IO
Namespace ApagarLogs
<ComClass()> _
Public Class LogsLT

#Region "Declare Functions"
    ''' <summary>
    ''' Maps an index from 1 to 4 to a subfolder name; any other index falls through and returns
    ''' Nothing.
    ''' </summary>
    Private Function RetornaSubpasta(Tipo As Integer) As String
        Select Case Tipo
            Case 1
                Return "LOG"
            Case 2
                Return "ERRO"
            Case 3
                Return "TMP"
            Case 4
                Return "TRASH"
        End Select
    End Function
#End Region
    ''' <summary>
    ''' Deleta Arquivos
    ''' </summary>
    Public Function DeleteFiles(data As Dictionary(Of String, String)) As Boolean
        Try
            Dim PathLT As String = data("caminho")
            ' A missing key or a non-numeric day count throws here, which the Catch turns into
            ' False.
            Dim DiasLogs As Integer = Convert.ToInt32(data("diasLogs"))

            ' With `DiasLogs` = 7 and today the 10th, the limit is the 3rd, so files last written
            ' on the 3rd or earlier are deleted.
            Dim dataLimItens As Date = Now.AddDays(-(DiasLogs))
            Dim dataItem As Date

            If Trim(PathLT) = "" Then
                Return False
            End If

            mdlGeral.CriarArquivoLog("Iniciado Processo - Apagar LogsLT: DiasLog = " & DiasLogs, "LogsLT", "DeleteFiles", False, False, False)

            If Not Right(Trim(PathLT), 1) = "\" Then
                PathLT = PathLT & "\"
            End If
            ' The check is case-insensitive; for example `C:\App\` becomes `C:\App\lt2\`, while
            ' `C:\X\LT2\` is left unchanged.
            If InStr(UCase(Trim(PathLT)), "\LT2\") = 0 Then
                PathLT &= "lt2\"
            End If

            Dim Pasta As String
            Dim Inf As DirectoryInfo
            Dim Arq As FileInfo
            For t As Integer = 1 To 4
                Pasta = RetornaSubpasta(t)

                ' If the path already contains this subfolder as a segment, the path itself is
                ' scanned instead of a child folder.
                If InStr(UCase(Trim(PathLT)), "\" & Pasta & "\") = 0 Then
                    Inf = New DirectoryInfo(PathLT & Pasta & "\")
                Else
                    Inf = New DirectoryInfo(PathLT)
                End If
                If Inf.Exists Then
                    'Apaga os arquivos com mais de (X) dias

                    For Each Arq In Inf.GetFiles
                        If Arq.Name.ToLower.EndsWith(".log") Then
                            If Date.TryParse(Arq.LastWriteTime, dataItem) Then
                                ' Only the date parts are compared, so a result of 0 or more means
                                ' the file's date is on or before the limit.
                                If Date.Compare(dataLimItens.Date, dataItem.Date) >= 0 Then
                                    Arq.Delete()
                                End If
                            End If
                        End If
                    Next
                End If

            Next
            mdlGeral.CriarArquivoLog("Finalizado Processo - Apagar LogsLT", "LogsLT", "DeleteFiles", False, False, False)
            Return True
        Catch ex As Exception
            ' Files deleted before the failure stay deleted.
            mdlGeral.CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "LogsLT", "DeleteFiles", False, True, False)
            Return False
        End Try
    End Function

End Class

End Namespace
