/*
 * Hourly pull of Anuncio records: posts the latest reference date to the announcements endpoint
 * for this database's CNPJ and imports each item under 'announcements'.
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

namespace MideZo.Modules.Processamentos.Interno
{
    public sealed class PainelAvisos : BaseProcessamento
    {
        public override string Descricao()
        {
            return "ANC - Interno Norvale Tecnologia";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Interno;
        }

        public override int Id() => 64;

        public override void OnConfigure()
        {
            base.OnConfigure();
            this.Habilitado = true;
            this.Continuo = false;
            this.Periodicidade = Periodicidade.Segundos;
            this.Configuravel = false;
            // Periodicidade is Segundos, so 3600 is one hour for both the normal and the error
            // interval.
            this.Intervalo = 3600;
            this.IntervaloErro = 3600;
        }

        public override bool Processar()
        {
            try
            {
                var postBody = JsonConvert.SerializeObject(new
                {
                    updated_at = new BodyPainelAnuncios { AtualizadoEm = Anuncio.UltimaDataReferencia() },
                });

                string response = HttpRequest.Post(ApiURL.GetAnnouncementsUri() + "/" + DBHelper.RecuperaCnpj(), postBody);

                // An empty response means nothing to import and still counts as success.
                if (string.IsNullOrEmpty(response))
                    return true;

                // The array is taken from the announcements key and deserialized again as
                // Anuncio[]; a missing key makes ToString throw.
                response = JsonConvert.DeserializeObject<JObject>(response)["announcements"].ToString();

                foreach (var item in JsonConvert.DeserializeObject<Anuncio[]>(response))
                {
                    // Each item is imported separately; an exception aborts the remaining items
                    // and is rethrown.
                    Anuncio.ImportarIoty(item);
                }
                return true;
            }
            catch
            {
                throw;
            }
        }

        internal class BodyPainelAnuncios
        {
            /// <summary>
            /// Serialized under the literal key updated_at.tg inside the updated_at object of the
            /// body.
            /// </summary>
            [JsonProperty(PropertyName = "updated_at.tg")]
            public DateTimeOffset AtualizadoEm { get; set; }
        }
    }
}
