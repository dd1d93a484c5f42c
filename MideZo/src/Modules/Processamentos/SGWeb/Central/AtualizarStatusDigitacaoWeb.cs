/*
 * Job that processes pending "status_central" queue entries when a central configuration exists.
 * For each entry it deserializes the stored JSON into a CentralNegocios and has that object update
 * its web-entry status, passing the queue entry along. It skips an entry when another integration
 * is still pending for the same central code.
 */
#region Usings
using MideZo.Model.SGWeb.Central;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
#endregion

namespace MideZo.Modules.Processamentos.SGWeb.Central
{
    public sealed class AtualizarStatusDigitacaoWeb : Core.Modules.Processamentos.BaseProcessamento
    {
        #region Methods


        public override int Id()
        {
            return 53;
        }
        public override string Descricao()
        {
            return "Integração Status Digitação Web - Central de Negócios SGWeb";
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
            // Read in seconds, 35 gives a short polling cycle.
            Intervalo = 35;
            IntervaloErro = 0;
            PrevisaoExecucao = DateTime.Now.AddDays(1);
            DependenciaDorvaTro = true;
            VersaoDorvaTro = 180900;
        }

        public override bool Processar()
        {
            try
            {
                if (CentralNegocios.ExisteConfiguracao())
                {
                    // Only entries tagged "status_central" are read here. Other tags are handled
                    // by other jobs.
                    foreach (var fila in FilaSGWeb.IntegracoesPendentes("status_central"))
                        {
                            // While ExisteIntegracaoPendente reports work pending for this entry's
                            // CentralCodigo, the entry is left untouched in this run, so the
                            // status update waits for that work.
                            if (!FilaSGWeb.ExisteIntegracaoPendente(fila.CentralCodigo))
                            {
                                // The deserialized object receives the queue entry itself, so
                                // AtualizarStatusDigitacaoWeb works with both the parsed data and
                                // the entry.
                                var central = fila.Json.DeserializeJSon<CentralNegocios>();
                                central.AtualizarStatusDigitacaoWeb(fila);
                            }                            
                        }
                    
                }
                else
                {
                    // The message is JSON text carried in an alert-type MonitorException that
                    // flags missing integration settings.
                    throw new MonitorException(
                    "{\"mensagem\": \"Dados para login na integração com o ErpLinear não configurados.\"}",
                    MonitorExceptionEnum.Types.Alerta, Util.NumeroErroDadosIntegracaoDesconfigurado);
                }

            }
            catch (Exception)
            {
                throw;
            }
            return true;
        }

        #endregion
    }
}
