/*
 * Once a day, pulls knowledge-base entries changed since the latest stored reference date.
 * Processar serialises that date into a JSON body, posts it to the knowledge-base API URI, and
 * passes each entry in the array response to BaseConhecimento.ImportarIoty.
 */
using MideZo.Model.Interno;
using Newtonsoft.Json;
using System;
using System.Net.Http;

namespace MideZo.Modules.Processamentos.Interno
{
    public sealed class BaseDeConhecimentos : MideZo.Core.Modules.Processamentos.BaseProcessamento
    {
        #region publico

        // HERDADO

        /// <returns>Descrição do Processamento</returns>
        public override string Descricao()
        {
            return "KBS - Interno PritaTecs";
        }

        /// <returns>Grupo do Processamento</returns>
        public override LinearMonitorCommons.Model.GrupoProcessamento Grupo()
        {
            return LinearMonitorCommons.Model.GrupoProcessamento.Interno;
        }

        /// <returns>Identificador unico do Processamento</returns>
        public override int Id()
        {
            return 65;
        }

        /// <summary>
        /// Configurações de um no Processamento
        /// </summary>
        public override void OnConfigure()
        {
            base.OnConfigure();

            // The job runs once a day and does not repeat continuously. After an error it waits 60
            // * 12 * 60 = 43200 seconds, which is 12 hours.
            Habilitado = true;
            Continuo = false;
            Periodicidade = MideZo.Core.Model.Periodicidade.Diaria;
            Configuravel = false;
            Intervalo = 0;
            IntervaloErro = 60 * 12 * 60; // segundo | minuto | horas
        }

        /// Processamento
        /// Este metodo será chamado conforme configurações acima, para maiores informações consulte a documentação.
        public override bool Processar()
        {
            try
            {
                BodyBaseConhecimento body = new BodyBaseConhecimento();
                // The request asks only for entries after the newest date already stored, so each
                // run fetches just the changes.
                body.AtualizadoEm = BaseConhecimento.UltimaDataReferencia();
                string json = JsonConvert.SerializeObject(body);

                string response = Tarefas.HttpRequest.Post(Core.ApiURL.GetKnowledgeBasesUri(), json);

                // A null or empty response imports nothing, and the run still counts as
                // successful.
                if (!string.IsNullOrEmpty(response))
                {
                    var data = JsonConvert.DeserializeObject<BaseConhecimento[]>(response);
                    foreach (var item in data)
                    {
                        BaseConhecimento.ImportarIoty(item);
                    }
                }

                return true;
            }
            catch
            {
                throw;
            }
        }
        #endregion

        internal class BodyBaseConhecimento
        {
            /// <summary>
            /// Newtonsoft writes this property under the literal key "updated_at.tg", dot included.
            /// </summary>
            [JsonProperty(PropertyName = "updated_at.tg")]
            public DateTimeOffset AtualizadoEm { get; set; }
        }

    }

}
