/*
 * Issues session tokens. A signed JWT string is built, stored in cydero_tokens with its generation
 * time, lifetime and user, and then expired rows are purged. RecuperarNovo runs these steps in
 * order: generate, save (taking Id from the new row), then delete. Only Valor and ExpiraEm are
 * serialized; Id, IdUsuario and DataHoraGeracao are ignored by the data contract.
 */
using System;
using System.Data;
using System.IdentityModel.Tokens.Jwt;
using System.Runtime.Serialization;
using System.Text;
using Microsoft.IdentityModel.Tokens;
using EvneNex.DB;
using Data = EvneNex.Data;
using System.Reflection;

namespace DorveTo.Model.Seguranca
{
    [DataContract(Name = "Token")]
    public class Token
    {
        /// <summary>
        /// 1440 minutes times 60 gives 86400 seconds, one day; this is stored in expira_em and read
        /// back by the purge through SEC_TO_TIME.
        /// </summary>
        private const long EXPIRA_EM = 1440 * 60;

        [DataMember(Name = "valor")]
        public string Valor { get; set; }

        [DataMember(Name = "expiraEm")]
        public long ExpiraEm { get; set; }

        [IgnoreDataMember]
        public long Id { get; set; }

        [IgnoreDataMember]
        public long IdUsuario { get; set; }

        [IgnoreDataMember]
        public DateTime DataHoraGeracao { get; set; }

        public static Token RecuperarNovo(int idUsuario)
        {
            try
            {
                var token = new Token
                {
                    ExpiraEm = EXPIRA_EM,
                    DataHoraGeracao = DateTime.Now,
                    Valor = GerarNovo(),
                    IdUsuario = idUsuario
                };

                // Saving happens before the purge, so the new token is never old enough to be
                // deleted by the same call. If the purge fails, the exception still leaves
                // RecuperarNovo after the row was written.
                token.Id = Gravar(token);

                DeletarTokensInvalidos();

                return token;
            }
            catch
            {
                throw;
            }
        }

        static long Gravar(Token token)
        {
            try
            {
                Data.Map myMapa = new Data.Map();
                // Passing 0 with an auto-increment primary key lets the database assign the id,
                // which LastId returns.
                myMapa.Add("id", 0, Data.Map.TipoDadoX.Int, Data.Map.TipoKeyX.Primario_AutoIncremento);
                myMapa.Add("valor", token.Valor, Data.Map.TipoDadoX.String, Data.Map.TipoKeyX.Nulo);
                myMapa.Add("expira_em", token.ExpiraEm, Data.Map.TipoDadoX.String, Data.Map.TipoKeyX.Nulo);
                myMapa.Add("data_hora_geracao", token.DataHoraGeracao, Data.Map.TipoDadoX.String, Data.Map.TipoKeyX.Nulo);
                myMapa.Add("id_usuario", token.IdUsuario, Data.Map.TipoDadoX.String, Data.Map.TipoKeyX.Nulo);

                return myMapa.Salvar("cydero_tokens").LastId;
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                // The original error is logged first and then replaced, so callers see only this
                // generic message.
                throw new Exception("Não foi possível criar o token em nossa base de dados. Entre em contato com o suporte técnico.");
            }
        }

        static string GerarNovo()
        {
            try
            {
                const string key = "JWT_SIGNING_KEY_PLACEHOLDER_REPLACE_WITH_A_LONG_RANDOM_SECRET_VALUE";

                // The signing algorithm URI names HMAC-SHA256 over the UTF-8 bytes of the constant
                // key.
                var creds = new SigningCredentials(new SymmetricSecurityKey(Encoding.UTF8.GetBytes(key)), "http://www.w3.org/2001/04/xmldsig-more#hmac-sha256");
                var token = new JwtSecurityToken(new JwtHeader(creds), new JwtPayload
                {
                    {"exp ", EXPIRA_EM},
                    {"data_hora_geracao", DateTime.Now}
                });

                var handler = new JwtSecurityTokenHandler();
                var jwt = handler.WriteToken(token);
                // WriteToken yields the compact header.payload.signature form; reading it back and
                // taking RawData returns that same string.
                return handler.ReadJwtToken(jwt).RawData;
            }
            catch
            {
                throw;
            }

        }

        static void DeletarTokensInvalidos()
        {
            try
            {
                // A row is removed once data_hora_geracao plus expira_em seconds is earlier than
                // now(); a token made at 10:00 with 86400 seconds goes after 10:00 the next day.
                string sql = "DELETE FROM cydero_tokens WHERE addtime(data_hora_geracao,SEC_TO_TIME(expira_em)) < now()";

                using (var conn = DBHelper.ConexaoBD())
                {
                    DBHelper.ExecutaInstrucaoSQL(sql, conn, false);
                }

            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }
    }
}
