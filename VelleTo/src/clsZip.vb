''' <summary>
''' Wraps the SevenZip library to create and extract .7z archives, pointing it at a 7z.dll before
''' each compression. compactaArquivo packs one file and works out a default DLL folder and output
''' name. descompactaArquivo extracts a whole archive into a folder. Compress7Zip packs a file
''' together with a fixed log file into a password-protected archive. The first two show a message
''' box and return False on any exception.
''' </summary>
Public Class clsZip

    Public Function compactaArquivo(ByVal arquivoOrigem As String, Optional ByVal arquivoDestino As String = "", Optional ByVal strPathLib As String = "") As Boolean
        Dim busc_arq As New OpenFileDialog

        Try
            If strPathLib.Trim = "" Then
                ' AppPath is set from the base directory only when it is blank, so a value it
                ' already holds is used as is.
                If Trim(AppPath) = "" Then
                    AppPath = System.AppDomain.CurrentDomain.BaseDirectory.ToString()
                End If
                strPathLib = AppPath
                ' BaseDirectory ends in a backslash, so cutting at the last one leaves the folder.
                ' For example, C:\App\ becomes C:\App before \7z.dll is appended.
                strPathLib = strPathLib.Remove(strPathLib.LastIndexOf("\"))
            End If

            ' One-slot array, because CompressFiles takes a list and only the source file goes in.
            Dim arquivos As String() = New String(0) {}
            SevenZip.SevenZipBase.SetLibraryPath(strPathLib + "\7z.dll")

            Dim NomeArquivo As String
            arquivos(0) = arquivoOrigem

            If arquivoDestino.Trim = "" Then
                NomeArquivo = IO.Path.GetFileNameWithoutExtension(arquivoOrigem)
                ' The default output sits beside the source with its extension replaced. For
                ' example, C:\x\a.xml gives C:\x\a.7z.
                arquivoDestino = IO.Path.GetDirectoryName(arquivoOrigem) + "\" + NomeArquivo + ".7z"
            End If

            Dim zip As New SevenZip.SevenZipCompressor
            zip.ArchiveFormat = SevenZip.OutArchiveFormat.SevenZip
            zip.CompressionMode = SevenZip.CompressionMode.Create
            zip.CompressionMethod = SevenZip.CompressionMethod.Default
            zip.DirectoryStructure = False 'inclui com subdiretorios dentro o arquivo zip
            zip.CompressionLevel = SevenZip.CompressionLevel.Normal

            zip.CompressFiles(arquivoDestino, arquivos)
            Return True

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Return False
        End Try
    End Function

    Public Function descompactaArquivo(ByVal arquivoOrigem As String, ByVal arquivoDestino As String) As Boolean

        Try
            ' Using disposes the extractor, which releases the archive even when ExtractArchive
            ' throws.
            Using em As New SevenZip.SevenZipExtractor(arquivoOrigem)
                em.ExtractArchive(arquivoDestino)
            End Using
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function

    Public Function Compress7Zip(ByVal cArqIn As String, ByVal cArqOut As String)

        Dim strPathLib As String = "c:\temp\zip\7z.dll"

        SevenZip.SevenZipBase.SetLibraryPath(strPathLib)
        ' New String(1) gives upper bound 1, so the array has two slots: the input file and the
        ' log file.
        Dim arquivos As String() = New String(1) {}

        arquivos(0) = cArqIn
        arquivos(1) = "c:\temp\zip\nfce2.log"

        Dim zip As New SevenZip.SevenZipCompressor()
        zip.ArchiveFormat = SevenZip.OutArchiveFormat.SevenZip
        zip.CompressionMode = SevenZip.CompressionMode.Create
        zip.CompressionMethod = SevenZip.CompressionMethod.Default
        zip.DirectoryStructure = False 'inclui com subdiretorios dentro o arquivo zip
        zip.CompressionLevel = SevenZip.CompressionLevel.Normal
        zip.CompressFilesEncrypted(cArqOut, "1234", arquivos)

        MsgBox("Compactado!!!")

        ' There is no Try here, so any failure from the library reaches the caller instead of
        ' returning False.
        Return True
    End Function
End Class
