/*
 * Runs the WMS Quebec shipment import through the Linearlib.clsLinear COM object, under the lock
 * and parameter check of BaseQuebec. Processar resets the integration status and records a start
 * entry. It then calls ImportarExpedicao and records completion. If the import throws, the
 * completion entry is never written and the exception goes on to BaseQuebec, which registers the
 * failure.
 */
using MideZo.Core.Model;
using MideZo.Model.WmsQuebec;
using System;

namespace MideZo.Modules.Processamentos.WmsQuebec
{
    public sealed class WmsQuebecImportaExpedicao : BaseQuebec
    {
        public override int Id()
        {
            return 29;
        }

        public override string Descricao()
        {
            return "Integração WMS Quebec - Importação de Expedição";
        }

        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = true;
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = false;
            Intervalo = 900;
            IntervaloErro = 0;
            // First run is due one day after configuration, then every 900 seconds.
            PrevisaoExecucao = DateTime.Now.AddDays(1);
        }

        public override bool Processar()
        {
            try
            {
                StatusIntegracao.ReiniciarStatus();
                StatusIntegracao.RegistrarAtividade(StatusIntegracao.TipoAtividade.inicio);
                // Late-bound COM object, so ImportarExpedicao is resolved only at run time.
                dynamic linear = Microsoft.VisualBasic.Interaction.CreateObject("Linearlib.clsLinear");
                linear.ImportarExpedicao();
                StatusIntegracao.RegistrarAtividade(StatusIntegracao.TipoAtividade.concluido);

                return true;
            }
            catch
            {
                // The bare catch rethrows every exception unchanged.
                throw;
            }
        }
    }
}
