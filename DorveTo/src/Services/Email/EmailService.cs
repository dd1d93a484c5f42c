/*
 * Sends one HTML email over SMTP, attaches a file if the given path exists, and reports the
 * outcome as a bool instead of throwing. The sender address and password on the passed model are
 * overwritten before use, so the caller's model changes. Any failure is logged and returns false.
 * This includes a PortaEnvio that is not a number, a bad address or a send error.
 */
using System;
using System.Net;
using System.Net.Mail;
using System.IO;
using DorveTo.Model.Email;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;

namespace DorveTo.Services.Email
{
    public class EmailService : BaseModel
    {

        public bool EnviarEmail(EmailModel email)
        {
            try

            {
                // This replaces whatever sender the caller set. The same fields then serve as the
                // From address and the SMTP login.
                email.EmailEnvio = "avisos@empresa.example";
                email.SenhaEmail = "<SMTP_PASSWORD>";
                // The server comes from the model's ServidorSmtp/PortaEnvio; unset, this machine on 587.
                using (SmtpClient smtp = new SmtpClient(string.IsNullOrEmpty(email.ServidorSmtp) ? "127.0.0.1" : email.ServidorSmtp, string.IsNullOrEmpty(email.PortaEnvio) ? 587 : Convert.ToInt32(email.PortaEnvio)))
                {
                    smtp.Credentials = new NetworkCredential(email.EmailEnvio, email.SenhaEmail);
                    // SSL is required whether the port comes from the model or from the default.
                    smtp.EnableSsl = true;

                    // Criando a mensagem
                    using (MailMessage mail = new MailMessage())
                    {
                        mail.From = new MailAddress(email.EmailEnvio);
                        mail.Subject = email.Assunto;
                        mail.Body = email.Body;



                        mail.IsBodyHtml = true;
                        // MailAddressCollection.Add takes a comma-separated list, so several
                        // recipients can go in Destinario. A null or empty value throws, and the
                        // method then returns false.
                        mail.To.Add(email.Destinario);



                        // Verifica se há um caminho para o arquivo e anexa
                        if (!string.IsNullOrEmpty(email.CaminhoAnexo) && File.Exists(email.CaminhoAnexo))
                        {
                            // Cria o anexo
                            Attachment anexo = new Attachment(email.CaminhoAnexo);
                            // A path that is empty or missing is skipped without error, and the
                            // mail is still sent without an attachment.
                            mail.Attachments.Add(anexo);
                        }



                        // Enviando o e-mail
                        smtp.Send(mail);
                    }
                }


                return true;
            }
            catch (Exception ex)
            {
                // Only the log keeps the exception details. The caller gets nothing but false.
                Util.CriarLog("Erro: " + ex.Message + " ----------- " + ex.StackTrace, "EmailService.cs", "EnviarEmail");
                return false;
            }
        }

    }
}
