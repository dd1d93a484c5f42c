using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;

namespace DorveTo.Model.Email
{
    public class EmailModel : BaseModel
    {
        /// <summary>
        /// Nome do usuário
        /// </summary>
        public string NomeUsuario { get; set; }
        
        /// <summary>
        /// Email que será usado para envio de email
        /// </summary>
        public string EmailEnvio { get; set; }

        /// <summary>
        /// Email do usuário que será exibido no campo responder para 
        /// </summary>
        public string EmailResposta { get; set; }
        
        /// <summary>
        /// Senha do Email
        /// </summary>
        public string SenhaEmail { get; set; }
        
        /// <summary>
        /// Servidor SMTP
        /// </summary>
        public string ServidorSmtp { get; set; }
        
        /// <summary>
        /// Porta de envio
        /// </summary>
        public string PortaEnvio { get; set; }
        
        /// <summary>
        /// Segurança de envio
        /// </summary>
        public string SegurancaEnvio { get; set; }
        
        /// <summary>
        /// Endereço de email destino
        /// </summary>
        public string Destinario { get; set; }
        
        /// <summary>
        /// Assunto do email
        /// </summary>
        public string Assunto { get; set; }
        
        /// <summary>
        /// Body do Email
        /// </summary>
        public string Body { get; set; }
        
        /// <summary>
        /// Caminho do Anexo
        /// </summary>
        public string CaminhoAnexo { get; set; }

        public List<EmailModel> LocalizarPorQuery(string query)
        {
            List<EmailModel> lstEmail = new List<EmailModel>();
            try
            {
                using (IDbConnection conn = DBHelper.ConexaoBD(BancoConexao.WSLinear))
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(query, conn))
                    {
                        lstEmail = ConstruirEmails(reader);
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
            return lstEmail;
        }

        private static List<EmailModel> ConstruirEmails(IDataReader reader)
        {
            List<EmailModel> lstEmail = new List<EmailModel>();
            try
            {
                while (reader.Read())
                {
                    EmailModel email = new EmailModel
                    {
                        NomeUsuario = reader.GetString(reader.GetOrdinal("nome_usuario")),
                        EmailEnvio = reader.GetString(reader.GetOrdinal("email_envio")),
                        EmailResposta = reader.GetString(reader.GetOrdinal("email_resposta")),
                        SenhaEmail = reader.GetString(reader.GetOrdinal("senha_email")),
                        ServidorSmtp = reader.GetString(reader.GetOrdinal("servidor_smtp")),
                        PortaEnvio = reader.GetString(reader.GetOrdinal("porta_envio")),
                        SegurancaEnvio = reader.GetString(reader.GetOrdinal("Seguranca_envio"))
                    };
                    email.AlimentaValoresCorrentes(reader);
                    lstEmail.Add(email);
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
            }

            return lstEmail;
        }
    }
}
