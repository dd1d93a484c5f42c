/*
 * An internal processing that posts a customer monitoring snapshot to the monitoring service. It
 * belongs to the internal group, is not configurable and is included in health checks. It runs
 * every 900 seconds, with the first run five minutes after configuration. Processar reports
 * success without posting when posting is disabled or the machine name contains "desenv". A
 * timeout is rethrown as an exception with a readable message.
 */
using MideZo.Core.Model;
using System;
using MideZo.Core.Modules.Tarefas;
using LinearMonitorCommons.Model;
using LinearMonitorCommons;

namespace MideZo.Core.Modules.Processamentos.Internos
{
    public sealed class Monitoramento : BaseProcessamento
    {
        private MonitoramentoCliente _monitoramento;

        public override int Id() => (int)Processamento.Lista.EnvioDeMonitoramentos;

        public override string Descricao() => "MDA - Interno Exemplo Software";

        public override LinearMonitorCommons.Model.GrupoProcessamento Grupo() => LinearMonitorCommons.Model.GrupoProcessamento.Interno;

        public override bool HealthCheck() => true;

        public override void OnConfigure()
        {
            base.OnConfigure();
            this.Habilitado = true;
            this.Continuo = false;
            this.Periodicidade = Periodicidade.Segundos;
            this.Configuravel = false;
            // 900 seconds is 15 minutes, which is the retry interval the timeout message states.
            this.Intervalo = 900;
            this.IntervaloErro = 0;
            this.PrevisaoExecucao = DateTime.Now.AddMinutes(5);
        }

        public override bool Processar()
        {
            try
            {
                var config = new MonitorConfig(-1);
                // Skipping still returns true, so HealthCheck records these skipped runs as
                // successful.
                if (!config.PermitePostaResposta()) return true;
                // The lowercased machine name is searched, so "Desenv-PC" also skips posting.
                if (LinearMonitorCommons.Helper.NomeMaquina().ToLower().IndexOf("desenv", StringComparison.Ordinal) >= 0) return true;
                
                _monitoramento = new MonitoramentoCliente();
                HttpRequest.Post(ApiURL.GetCustomerMonitoringUri(),
                                                        BaseModel.ToJson(_monitoramento));

                return true;
            }
            catch(System.Net.WebException webEx)
            {
                // Only a timeout is replaced: the new exception copies the stack trace and status
                // into its text but has no inner exception, while other WebException statuses are
                // rethrown unchanged.
                if (webEx.Status == System.Net.WebExceptionStatus.Timeout)
                {
                    var msg = "Os dados de monitoramento foram gerados com sucesso mas, o servidor da Exemplo Software "
                              + "não está respondendo (http://monitoramento.example). Uma nova tentativa de "
                              + "comunicação será feita a cada 15 minutos de forma automática.\n\n" +
                              "Stack:" + webEx.StackTrace + "\n\n" +
                                    "Erro:" + webEx.Message + "\n" +
                                    $"Status:{webEx.Status}.";
                    throw new Exception(msg);
                }
                throw;
            }
            catch
            {
                throw;
            }
        }
    }
}
