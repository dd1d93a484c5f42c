/*
 * Hourly pull of PlanoFundo records: posts the latest reference date to the backgrounds endpoint
 * for this database's CNPJ and imports each record returned under 'backgrounds'.
 */
using MideZo.Core;
using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using MideZo.Model.Interno;
using MideZo.Modules.Tarefas;
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;

namespace MideZo.Modules.Processamentos.Interno
{
    public sealed class ImportaPlanoFundo : BaseProcessamento
    {
        public override string Descricao()
        {
            return "LGSG - Interno Norvale Tecnologia";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Interno;
        }

        public override int Id() => 76;

        public override void OnConfigure()
        {
            base.OnConfigure();
            this.Habilitado = true;
            this.Continuo = false;
            this.Periodicidade = Periodicidade.Segundos;
            this.Configuravel = false;
            this.Intervalo = 3600;
            this.IntervaloErro = 3600;
        }

        public override bool Processar()
        {
            try
            {
                // The body is nested: an updated_at object whose single property is written under
                // the literal key updated_at.tg.
                var postBody = JsonConvert.SerializeObject(new
                {
                    updated_at = new BodyPlanoFundo { AtualizadoEm = PlanoFundo.UltimaDataReferencia() },
                });

                string response = HttpRequest.Post(ApiURL.GetBackgroundsUri() + "/" + DBHelper.RecuperaCnpj(), postBody);

                // An empty response imports nothing and still counts as success.
                if (!string.IsNullOrEmpty(response))
                {
                    // A JSON object without a backgrounds key makes the indexer return null and
                    // ToString throw, which reaches the caller through the rethrow below.
                    response = JsonConvert.DeserializeObject<JObject>(response)["backgrounds"].ToString();

                    foreach (var item in JsonConvert.DeserializeObject<List<PlanoFundo>>(response))
                    {
                        // Records are imported one by one in response order; an exception stops
                        // the rest.
                        PlanoFundo.ImportarIoty(item);
                    }
                }

                return true;
            }
            catch
            {
                throw;
            }
        }

        internal class BodyPlanoFundo
        {
            [JsonProperty(PropertyName = "updated_at.tg")]
            public DateTimeOffset AtualizadoEm { get; set; }
        }
    }
}
