/*
 * Job that pulls new or changed customers from a paged remote endpoint and imports each one
 * locally. Processar starts from the last reference date stored by ClienteApp and asks
 * RecuperarClientes for page after page. It imports every customer on each page and stops when a
 * request does not return OK or the page reports no next page. If the integration is not
 * configured, it throws an alert instead.
 */
#region Usings
using MideZo.Model;
using MideZo.Model.SGWeb;
using MideZo.Model.SGWeb.AppPromocao;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Net;
using System.Net.Http;
#endregion

namespace MideZo.Modules.Processamentos.SGWeb.AppPromocao
{
    public sealed class ImportarClientesApp : Core.Modules.Processamentos.BaseProcessamento
    {
        #region Methods

        public override int Id()
        {
            return 62;
        }

        public override string Descricao()
        {
            return "Integração de Clientes- Linear App (SGWeb)";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.SGWeb;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = false;
            Continuo = false;
            Periodicidade = Core.Model.Periodicidade.Segundos;
            Configuravel = true;
            // Read in seconds, 7200 is two hours between runs.
            Intervalo = 7200;
            IntervaloErro = 0;
        }

        public override bool Processar()
        {
            try
            {
                if (Model.SGWeb.AppPromocao.Promocao.EpromoConfigurado())
                {
                    // Every page request in this run sends the same reference date, so the pages
                    // form one consistent result set.
                    var dataReferencia = ClienteApp.UltimaDataReferencia();
                    var pageIndex = 1;
                    ResultadoPaginado<Cliente> clientes;
                    do
                    {
                        // The post-increment requests pages 1, 2, 3 and so on, one per pass.
                        clientes = this.RecuperarClientes(dataReferencia, pageIndex++);
                        // A null page means the request did not return OK. The customers already
                        // imported in this run are kept, and the loop ends.
                        if (clientes != null)
                        {
                            foreach (var cliente in clientes.Items)
                            {
                                cliente.ImportarSGWeb();
                            }
                        }
                    } while (clientes != null && clientes.Pagination.HasNextPage);
                    return true;
                }
                else
                {
                    // The message is JSON text carried inside a MonitorException of alert type,
                    // using the error number for missing integration settings.
                    throw new MonitorException(
            "{\"mensagem\": \"Dados para login na integração com o Linear App não configurados.\"}",
            MonitorExceptionEnum.Types.Alerta, Util.NumeroErroDadosIntegracaoDesconfigurado);
                }
            }
            catch
            {
                throw;
            }
        }
        
        private ResultadoPaginado<Cliente> RecuperarClientes(DateTimeOffset dataReferencia, int pageIndex)
        {            
            string json = null;
            try
            {
                // This serializes to
                // {"dataReferencia":...,"paginacao":{"pageSize":50,"pageIndex":n}}, so each call
                // asks for at most 50 customers.
                var obj = new { dataReferencia = dataReferencia, paginacao = new { pageSize = 50, pageIndex = pageIndex } };
                var payLoad = JsonConvert.SerializeObject(obj);
                var result = Http.Post(Http.BaseUrl + "/app/clientes/etl/novos-ou-alterados", payLoad, true);
                if (result.StatusCode == HttpStatusCode.OK)
                {
                    // .Result blocks until the body is fully read, which keeps the method
                    // synchronous.
                    json = result.Content.ReadAsStringAsync().Result;
                    var jobject = JsonConvert.DeserializeObject<Newtonsoft.Json.Linq.JObject>(json);
                    // The page sits under a "content" property of the response. If that property
                    // is absent, jcontent is null and the ToString call throws, and the catch
                    // below wraps that exception together with the raw JSON.
                    var jcontent = jobject["content"];
                    return JsonConvert.DeserializeObject<ResultadoPaginado<Cliente>>(jcontent.ToString());                    
                }
                // Any status other than OK returns null, and the caller treats null as the end of
                // paging.
                return null;
            }
            catch (Exception e)
            {
                // json is set only after the body has been read. Parsing failures therefore carry
                // the raw response text in their message, while earlier failures such as the POST
                // itself are rethrown unchanged.
                if (json != null)
                    throw new Exception(e.Message + " JSON: " + json, e);
                else
                    throw;
            }
        }
        #endregion
    }
}
