' Sends one HTML email over SMTP using connection settings held in five properties, and the class
' is exposed to COM. The host, port, user, password and SSL properties must be set before
' EnviarEmail is called. EnviarEmail builds a MailMessage from its arguments, then opens an
' SmtpClient with those stored settings and sends the message. Any exception is caught, shown in a
' message box through clsPlugin together with the inner exception's message, and reported by
' returning False.
Imports System.Net

<ComClass()>
Public Class Email

#Region "Properties"
    ''' <summary>
    ''' The port is kept as text and converted to Int32 only when sending, so a non-numeric value
    ''' throws inside the Try and EnviarEmail returns False.
    ''' </summary>
    Private mPortaSMTP As String
    Private mHostSMTP As String
    Private mUserSMTP As String
    Private mPwdSMTP As String
    Private mSSLSMTP As Boolean

    Public Property PortaSMTP As String
        Get
            Return mPortaSMTP
        End Get
        Set(ByVal Value As String)
            mPortaSMTP = Value
        End Set
    End Property

    Public Property HostSMTP As String
        Get
            Return mHostSMTP
        End Get
        Set(ByVal Value As String)
            mHostSMTP = Value
        End Set
    End Property

    Public Property UserSMTP As String
        Get
            Return mUserSMTP
        End Get
        Set(ByVal Value As String)
            mUserSMTP = Value
        End Set
    End Property

    Public Property PwdSMTP() As String
        Get
            Return mPwdSMTP
        End Get
        Set(ByVal Value As String)
            mPwdSMTP = Value
        End Set
    End Property

    Public Property SSLSMTP As Boolean
        Get
            Return mSSLSMTP
        End Get
        Set(ByVal Value As Boolean)
            mSSLSMTP = Value
        End Set
    End Property

#End Region

    Public Function EnviarEmail(ByVal from As String, ByVal recepient As String, ByVal bcc As String, ByVal cc As String, ByVal subject As String,
                              ByVal body As String, ByVal sAttach As String) As Boolean


        ' Created before the Try so the Catch block can use it to show the error.
        Dim clsPlugin As New VelleTo.clsPlugin

        Try

            ' SecurityProtocol is static, so this limits every later ServicePointManager
            ' connection in the process to TLS 1.2, not only this send.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Using message As New System.Net.Mail.MailMessage
                ' An empty or malformed sender address throws here, before anything is sent, and
                ' the call returns False.
                message.From = New System.Net.Mail.MailAddress(from)

                If Not String.IsNullOrWhiteSpace(recepient) Then
                    ' The recipient string is passed whole to To.Add, so it is not split on
                    ' semicolons the way CC and BCC are.
                    message.To.Add(recepient)
                End If
                If Not String.IsNullOrWhiteSpace(cc) Then
                    Dim ccs As String() = cc.Split(";"c)
                    ccs.ToList.ForEach(Sub(s)
                                           If Not String.IsNullOrWhiteSpace(s) Then
                                               message.CC.Add(New System.Net.Mail.MailAddress(s.Trim()))
                                           End If
                                       End Sub)
                End If
                If Not String.IsNullOrWhiteSpace(bcc) Then
                    Dim bccs As String() = bcc.Split(";"c)
                    bccs.ToList.ForEach(Sub(s)
                                            If Not String.IsNullOrWhiteSpace(s) Then
                                                message.Bcc.Add(New System.Net.Mail.MailAddress(s.Trim()))
                                            End If
                                        End Sub)
                End If
                message.Subject = subject
                message.Body = body
                message.IsBodyHtml = True
                message.Priority = System.Net.Mail.MailPriority.Normal

                If Not String.IsNullOrWhiteSpace(sAttach) Then
                    ' Attachment paths are split on commas, not semicolons, and a path whose file
                    ' does not exist is skipped without any error.
                    Dim aAttach As String() = sAttach.Split(","c)
                    aAttach.ToList.ForEach(Sub(s)
                                               If System.IO.File.Exists(s.Trim()) Then
                                                   message.Attachments.Add(New System.Net.Mail.Attachment(s.Trim()))
                                               End If
                                           End Sub)
                End If
                ' The client is disposed first and the message after it, which also releases the
                ' attachment file handles.
                Using mailClient As New System.Net.Mail.SmtpClient(mHostSMTP, Convert.ToInt32(mPortaSMTP))
                    mailClient.EnableSsl = Me.mSSLSMTP
                    mailClient.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
                    mailClient.UseDefaultCredentials = False
                    mailClient.Credentials = New System.Net.NetworkCredential(mUserSMTP, mPwdSMTP)
                    mailClient.Send(message)
                End Using
            End Using

            Return True

        Catch ex As Exception

            Dim strErro As String = "Erro ao enviar e-mail: " & ex.Message

            If Not ex.InnerException Is Nothing Then
                strErro = strErro & vbNewLine & "Detalhe: " & ex.InnerException.Message
            End If

            clsPlugin.MsgBox("Erro ao Enviar Email", strErro, "OK", 0, True)

            Return False
        End Try

    End Function
End Class
