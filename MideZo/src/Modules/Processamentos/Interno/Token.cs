/*
 * Caches an OAuth access token and its refresh token in static properties shared by the whole
 * process. Recuperar is the entry point: while Chave is null it requests a token with the
 * configured user and password, and afterwards it defers to Atualizar. Atualizar requests a new
 * pair with the refresh token only once HoraFimValidade has passed. Both paths post through
 * RecuperarOauth and set the end time with CalcularValidadeToken, which needs HoraInicioValidade
 * assigned first.
 */
using System;

namespace MideZo.Modules.Processamentos.Interno
{
    public static class Token
    {
        public static DateTime HoraInicioValidade { get; set; }

        public static DateTime HoraFimValidade { get; set; }

        public static string Chave { get; set; }
        public static string ChaveParaAtualizacao { get; set; }

        // The storage server's service account comes from MIDEZO_XML_USUARIO/MIDEZO_XML_SENHA;
        // unset, the account the module always used.
        private static string Usuario => Environment.GetEnvironmentVariable("MIDEZO_XML_USUARIO") ?? "app_service";
        private static string Senha => Environment.GetEnvironmentVariable("MIDEZO_XML_SENHA") ?? "YOUR_PASSWORD";

        public static bool Recuperar()
        {
            try
            {
                if (Chave == null)
                {
                    var oauth = RecuperarOauth("http://203.0.113.10/core/oauth/access_token?grant_type=password&username=" + Uri.EscapeDataString(Usuario) + "&password=" + Uri.EscapeDataString(Senha));
                    Chave = oauth.AccessToken;
                    ChaveParaAtualizacao = oauth.RefreshToken;
                    HoraInicioValidade = DateTime.Now;
                    // ExpiresIn is divided by 60 to turn seconds into whole minutes, so 3599
                    // seconds become 59.
                    HoraFimValidade = CalcularValidadeToken(oauth.ExpiresIn / 60);
                }
                else
                    Atualizar();
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        private static bool Atualizar()
        {
            try
            {
                // While the stored end time is still ahead, nothing is requested and Chave stays
                // as it is.
                if (DateTime.Now > HoraFimValidade)
                {
                    var oauth = RecuperarOauth("http://203.0.113.10/core/oauth/access_token?grant_type=refresh_token&refresh_token=" + ChaveParaAtualizacao);
                    Chave = oauth.AccessToken;
                    ChaveParaAtualizacao = oauth.RefreshToken;
                    HoraInicioValidade = DateTime.Now;
                    HoraFimValidade = CalcularValidadeToken(oauth.ExpiresIn / 60);
                }
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        private static DateTime CalcularValidadeToken(long minutos)
        {
            try
            {
                // Keeps 90% of the lifetime, truncated, so the token is renewed before the server
                // expires it: 60 minutes give 54, and 5 give 4 (4.5 truncated).
                double dMinutos = Math.Truncate(minutos * 0.9);
                minutos = long.Parse(dMinutos.ToString());
                DateTime dtTmpFim = HoraInicioValidade;
                dtTmpFim = dtTmpFim.AddMinutes(minutos);
                return dtTmpFim;
            }
            catch (Exception)
            {
                throw;
            }
        }

        private static MideZo.Model.Oauth RecuperarOauth(string url)
        {
            try
            {
                // The body always carries the user and password as JSON, even on a refresh
                // request, and the JSON response is deserialized into the Oauth model.
                return LinearMonitorCommons.Model.BaseModel.DeserializeJSon<MideZo.Model.Oauth>(
                MideZo.Modules.Tarefas.HttpRequest.Post(url,
                Newtonsoft.Json.JsonConvert.SerializeObject(new { username = Usuario, password = Senha }),
                MideZo.Modules.Tarefas.HttpRequest.LinearXmlHeaders(null)));
            }
            catch (Exception)
            {
                throw;
            }
        }
    }

}
