/*
 * Daily pull of humanized error messages: posts the latest MensagemHumanizada reference date to
 * the error-messages endpoint, with no CNPJ in the path, and imports each item found under
 * 'error_messages'.
 */
using MideZo.Core;
using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using MideZo.Model.Interno;
using MideZo.Modules.Tarefas;
using LinearMonitorCommons;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;

namespace MideZo.Modules.Processamentos.Interno
{
    public sealed class MensagensHumanizadas : BaseProcessamento
    {
        public override int Id() => 63;

        public override string Descricao()
        {
            return "MHA - Interno Norvale Tecnologia";
        }
        
        public override LinearMonitorCommons.Model.GrupoProcessamento Grupo()
        {
            return LinearMonitorCommons.Model.GrupoProcessamento.Interno;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();
            // Some of these first values are replaced below: IntervaloErro ends as 43200 and
            // PrevisaoExecucao as the next day at 04:00.
            Intervalo = 0;
            IntervaloErro = 0;
            Periodicidade = Periodicidade.Diaria;
            PrevisaoExecucao = DateTime.Now.AddDays(1);

            this.Habilitado = true;
            this.IntervaloErro = 43200; //12 horas
            this.Continuo = false;
            this.Configuravel = false;
            // Helper.SetTime receives hour 4, minute 0 and second 0 here, so the first run is due
            // at 04:00 the next day.
            this.PrevisaoExecucao = Helper.SetTime(DateTime.Now.AddDays(1), 4, 0, 0);
        }

        public override bool Processar()
        {
            try
            {
                // Same nested body shape as the other pulls: updated_at holding one property named
                // updated_at.tg.
                var postBody = JsonConvert.SerializeObject(new
                {
                    updated_at = new BodyMensagensHumanizadas { AtualizadoEm = MensagemHumanizada.UltimaDataReferencia() },
                });

                string response = HttpRequest.Post(ApiURL.GetErrorMessagesUri(), postBody);

                if (!string.IsNullOrEmpty(response))
                {
                    // A missing error_messages key makes ToString throw; an empty response skips
                    // the import and returns true.
                    response = JsonConvert.DeserializeObject<JObject>(response)["error_messages"].ToString();

                    foreach (var item in JsonConvert.DeserializeObject<MensagemHumanizada[]>(response))
                    {
                        MensagemHumanizada.ImportarIoty(item);
                    }
                }

                return true;
            }
            catch
            {
                throw;
            }
        }

        internal class BodyMensagensHumanizadas
        {
            [JsonProperty(PropertyName = "updated_at.tg")]
            public DateTimeOffset AtualizadoEm { get; set; }
        }
    }
}
