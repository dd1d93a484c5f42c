Imports System.Data.SQLite

Partial Public Class clsPlugin

    ''' <summary>
    ''' Brings the NFC-e QR code and consultation addresses from the WSLinear server
    ''' (api/nfce/urls) into the till's urls_nfce table (cfe.db3), then loads the list from it.
    ''' When the server cannot be reached the addresses already stored are used and the next
    ''' clsPlugin tries again.
    ''' </summary>
    Private Sub SincronizarUrls()
        If _sincronizado Then Return
        Try
            Dim lst As List(Of UrlsNfce) = BuscarUrlsNfceWS()
            If lst IsNot Nothing AndAlso lst.Count > 0 Then
                Dim dal As New ClsDAL
                Using cn As SQLiteConnection = dal.Iniciar_Conexao(AppPath & "\cfe.db3")
                    Using tr = cn.BeginTransaction()
                        Using cmd As New SQLiteCommand("CREATE TABLE IF NOT EXISTS urls_nfce (estado TEXT, ambiente INTEGER, url_qrcode TEXT, url_consulta TEXT)", cn, tr)
                            cmd.ExecuteNonQuery()
                            cmd.CommandText = "DELETE FROM urls_nfce"
                            cmd.ExecuteNonQuery()
                            cmd.CommandText = "INSERT INTO urls_nfce (estado, ambiente, url_qrcode, url_consulta) VALUES (@estado, @ambiente, @url_qrcode, @url_consulta)"
                            For Each u In lst
                                cmd.Parameters.Clear()
                                cmd.Parameters.AddWithValue("@estado", u.estado)
                                cmd.Parameters.AddWithValue("@ambiente", u.ambiente)
                                cmd.Parameters.AddWithValue("@url_qrcode", u.url_qrcode)
                                cmd.Parameters.AddWithValue("@url_consulta", u.url_consulta)
                                cmd.ExecuteNonQuery()
                            Next
                        End Using
                        tr.Commit()
                    End Using
                End Using
            End If
            _sincronizaFalhou = False
        Catch ex As Exception
            _sincronizaFalhou = True
            CriarLog("Erro ao sincronizar urls nfce: " & ex.Message, "clsPlugin", "SincronizarUrls", False, True, False)
        End Try
        Try
            _lstUrlsNFce.Clear()
            AtualizarListaUrlsNfce()
        Catch ex As Exception
            CriarLog("Erro ao carregar urls nfce: " & ex.Message, "clsPlugin", "SincronizarUrls", False, True, False)
        End Try
        _sincronizado = Not _sincronizaFalhou
    End Sub

End Class
