/*
 * Uploads an NFC-e XML with the sale's payment summaries to the CupomVerde integration, or cancels
 * an earlier upload by its NFC-e key. Both methods load the "CUPOMVERDE" integration record for
 * the branch and give its base URL a trailing slash. They return false without a request when
 * HABILITADO is 0, and otherwise post through Http.Post with that record. The boolean reports a
 * 200 OK status. The response body is handed back through the ref parameter; CancelarEnvioXML
 * hands it back only on failure. Exceptions, including JSON parse errors, reach the caller.
 */
using DorveTo.Model.CupomVerde.TagLinear;
using DorveTo.RenneTra;
using System;
using System.Net;
using System.Net.Http;
using Formatting = Newtonsoft.Json.Formatting;
using EvneNex;
using Newtonsoft.Json;

namespace DorveTo.Model.CupomVerde
{
    public class CupomVerdeService
    {
        #region Envio de XML para NFCe
        public bool EnviarXMLNFCe(DadosLinear dadoslinear, string xmlNFCe, int filial, ref string retorno)
        {
            try
            {
                var integracao = Integracao.LocalizarPorNome("CUPOMVERDE",filial);
                // The slash is added only when missing, so a base ending in "api" becomes "api/"
                // and joins as "api/v2/integracao/upload". The change is written onto the loaded
                // record itself.
                integracao.base_url = (integracao.base_url.EndsWith("/")) ? integracao.base_url : integracao.base_url + "/";

                //verifica se deve enviar para o CupomVerde
                if (integracao.HABILITADO == 0)
                {
                    // Returns before any request, leaving retorno as the caller passed it.
                    return false;
                }

                string url = integracao.base_url + EndPoint.ENVIOXML;
                var envioXML = new EnvioXML();
                // The idCupomVerde carried in DadosRV is what goes out as the cpf field.
                envioXML.cpf = dadoslinear.DadosRV.idCupomVerde;
                envioXML.xml = clsGeral.ReadStringByteArray(xmlNFCe);
                
                //percorrendo comprovantes de pagamento
                foreach (var pgto in dadoslinear.Pagamentos)
                {
                    // Each payment becomes one summary with its name, installment count and
                    // amount; an empty Pagamentos list sends an empty array.
                    var comprovantePagamento = new comprovantesPagamento();
                    comprovantePagamento.descricao = pgto.nome;
                    comprovantePagamento.parcelas = pgto.Parcelas;
                    comprovantePagamento.valorTotal = pgto.valor;
                    envioXML.comprovatesPagamento.Add(comprovantePagamento);
                }


                var jasonToSend = JsonConvert.SerializeObject(envioXML);

                //enviar para o Cupom Verde
                var response = Http.Post(url, jasonToSend, integracao, true);
                // The body is read before the status check, so retorno holds it on success and on
                // failure alike.
                retorno = response.Content.ReadAsStringAsync().Result;

                if (response.StatusCode == HttpStatusCode.OK)
                {
                    var respostaOk = JsonConvert.DeserializeObject<RetornoOk>(retorno);
                    return true;
                }

                // Any status other than 200, other 2xx codes included, ends in false; a body that
                // is not valid JSON throws here instead.
                var respostaErro = JsonConvert.DeserializeObject<RetornoErro>(retorno);

                return false;
            }
            catch (Exception)
            {
                throw;
            }
            
        }

        public bool CancelarEnvioXML(string ChaveNFCe, int filial, ref string retorno)
        {
            try
            {
                var integracao = Integracao.LocalizarPorNome("CUPOMVERDE",filial);
                integracao.base_url = (integracao.base_url.EndsWith("/")) ? integracao.base_url : integracao.base_url + "/";

                // The key is appended after a slash as given, producing
                // "v2/integracao/cancelamentos/{key}" under the base URL.
                string url = integracao.base_url + EndPoint.CANCELARENVIOXML+ "/" +ChaveNFCe;

                //verifica se deve enviar para o CupomVerde
                if (integracao.HABILITADO == 0)
                {
                    return false;
                }

                //enviar para o Cupom Verde
                var response = Http.Post(url, "", integracao, true);

                if (response.StatusCode == HttpStatusCode.OK)
                {
                    Util.CriarLog("NFCe cancelada na plataforma CUPOM VERDE!", "CupomVerdeService", "CancelarEnvioXML");
                    return true;
                }
                
                // Read only on failure, so after a successful cancel retorno keeps whatever the
                // caller passed in.
                retorno = response.Content.ReadAsStringAsync().Result;
       
                
                var respostaErro = JsonConvert.DeserializeObject<RetornoErro>(retorno);
                Util.CriarLog("Erro ao tentar canceladar na plataforma CUPOM VERDE!" + respostaErro.message, "CupomVerdeService", "CancelarEnvioXML");              
                return false;
            }
            catch (Exception)
            {
                throw;
            }

        }

        #endregion
    }
}
