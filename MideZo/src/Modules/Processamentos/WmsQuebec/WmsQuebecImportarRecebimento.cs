/*
 * Runs the WMS Quebec receiving import through the Linearlib.clsLinear COM object, inside the lock
 * and parameter check that BaseQuebec applies around Processar. Each run resets the integration
 * status, records a start entry, calls ImportarRecebimento and records completion. An exception
 * from the COM call leaves the status at start and reaches BaseQuebec, which registers the failure
 * instead of calling Atualiza.
 */
using MideZo.Core.Model;
using MideZo.Model.WmsQuebec;
using System;

namespace MideZo.Modules.Processamentos.WmsQuebec
{
    public sealed class WmsQuebecImportarRecebimento : BaseQuebec
    {
        public override int Id()
        {
            return 28;
        }

        public override string Descricao()
        {
            return "Integração WMS Quebec - Importação de Recebimento";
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
            // 900 seconds is 15 minutes between runs, while the first run is held back one day.
            PrevisaoExecucao = DateTime.Now.AddDays(1);
        }

        public override bool Processar()
        {
            try
            {
                StatusIntegracao.ReiniciarStatus();
                StatusIntegracao.RegistrarAtividade(StatusIntegracao.TipoAtividade.inicio);

                // A new COM object is created on every run.
                dynamic linear = Microsoft.VisualBasic.Interaction.CreateObject("Linearlib.clsLinear");
                linear.ImportarRecebimento();

                StatusIntegracao.RegistrarAtividade(StatusIntegracao.TipoAtividade.concluido);

                return true;
            }
            catch (Exception)
            {
                // Rethrown unchanged to BaseQuebec.Executar.
                throw;
            }
        }
    }
}
