/*
 * Runs the automatic stock update of product validity lots at most once per system date. It
 * refuses when the feature flag is off or when the recorded last run falls on or after today, then
 * updates the lots and records the run.
 */
#region using directives

using MideZo.Model;
using MideZo.Model.Interno;
using LinearMonitorCommons;

#endregion

namespace MideZo.Modules.Processamentos.Fechamento
{
    public sealed class BaixaAutomaticaLotesValidade : BaseFechamento
    {
        public override int Id() { return 80; }

        public override string Descricao() { return "Automatização da Gestão dos Lotes de Validade Produto"; }

        public override bool Processar()
        {
            if (!ControleBaixaAutomaticaValidade.Habilitado)
            {
                throw new MonitorException("Parâmetro CONTROLE_VALIDADE_BAIXA_AUTOMATICA diferente de 1");
            }

            var hoje = Helper.DataSistema();

            if (ControleBaixaAutomaticaValidade.UltimaExecucao().Date >= hoje.Date)
            {
                throw new MonitorException("Processamento já executado hoje.");
            }

            ProdutoValidade.AtualizarEstoqueLotes();

            // This line is reached only if the update returned without throwing, so a failed
            // update leaves the last-run date as it was and allows a retry.
            ControleBaixaAutomaticaValidade.AtualizarUltimaExecucao();

            return true;
        }
    }
}
