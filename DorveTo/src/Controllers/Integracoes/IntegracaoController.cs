/*
 * Receives an integration log record over HTTP PUT, checks new records, saves the record and
 * answers with a JSON retIntegracao describing the outcome. A record with id 0 must arrive with a
 * status equal to Integracao_logs_status.NaoEnviado and a non-empty retorno, or it is refused with
 * 406 before anything is saved. Any exception is written through Util.CriarLog under this
 * controller and method name.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Web.Http;
using DorveTo.Model.Integracoes;
using EvneNex;
using EvneNex.Model;

namespace DorveTo.Controllers.Integracoes
{
    public class IntegracaoController : ApiController
    {
        public IHttpActionResult Put([FromBody] Integracao_logs integracao_Logs)
        {

            try
            {
                HttpResponseMessage result;

                retIntegracao ret = new retIntegracao();

                // Only records with id 0 face the status check; any other id goes straight to
                // Gravar.
                if (integracao_Logs.id == 0)
                {

                    // Status is compared as an integer, so a non-numeric status makes
                    // Convert.ToInt32 throw and ends in the catch below rather than in a 406.
                    if (String.IsNullOrEmpty(integracao_Logs.status)
                        ||
                        Convert.ToInt32(integracao_Logs.status) != Convert.ToInt32(Integracao_logs_status.NaoEnviado)
                        ||
                        (Convert.ToInt32(integracao_Logs.status) == Convert.ToInt32(Integracao_logs_status.NaoEnviado) && String.IsNullOrEmpty(integracao_Logs.retorno))
                        )
                    {
                        result = new HttpResponseMessage(HttpStatusCode.NotAcceptable);
                        return ResponseMessage(result);
                    }
                }


                // On success ret carries Id as read after Gravar; on failure the response is 400
                // with the text of Erros and id_transaction 0.
                if (integracao_Logs.Gravar(false))
                {
                    ret.status_code = "201";
                    ret.mensagem = "Registro gravado com sucesso";
                    ret.id_transaction = integracao_Logs.Id;

                    result = new HttpResponseMessage(HttpStatusCode.Created);
                    result.Content = new StringContent(BaseModel.ToJson(ret), Encoding.UTF8, "application/json");

                }
                else
                {
                    result = new HttpResponseMessage(HttpStatusCode.BadRequest);
                    ret.status_code = ((int)result.StatusCode).ToString();

                    ret.mensagem = integracao_Logs.Erros.ToString();
                    ret.id_transaction = 0;
                    result.Content = new StringContent(BaseModel.ToJson(ret), Encoding.UTF8, "application/json");
                }

                return ResponseMessage(result);

            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "IntegracaoController", "Put");
                return null;
            }
        }

    }
}
