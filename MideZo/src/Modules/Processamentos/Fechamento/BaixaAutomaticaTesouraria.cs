/*
 * Settles receivable titles flagged for automatic settlement, using the system date and the
 * current clock time. For each title it saves the title, then builds and saves a cash/bank entry
 * from it. When the title has a treasury record, it stores that entry's number there.
 */
#region using directives

using MideZo.Model;
using System;

#endregion

namespace MideZo.Modules.Processamentos.Fechamento
{
    public sealed class BaixaAutomaticaTesouraria : BaseFechamento
    {
        #region Override methods

        public override int Id() { return 35; }

        public override string Descricao() { return "Baixa Automática de Títulos Oriundos de Tesouraria com a Carteira marcada para Baixa Automática"; }

        public override bool Processar()
        {
            try
            {
                var titulos = ContasReceber.TitulosParaBaixaAutomatica(LinearMonitorCommons.Helper.DataSistema(), DateTime.Now);

                foreach (var titulo in titulos)
                {
                    // grava o contas a receber
                    titulo.Gravar();

                    // grava o financeiro
                    var bco = CaixaBanco.BuildFromContasReceber(titulo);
                    // This is set before Gravar so the saved entry carries this history text.
                    bco.Historico = "Baixa Automática pelo MideZo";
                    bco.Gravar();

                    // grava o número do financeiro na tesouraria
                    if (titulo.TesourariaCaixa.Numero > 0)
                    {
                        // This runs after bco.Gravar, so it receives whatever number the entry
                        // holds once saved. Titles whose treasury number is zero or below are not
                        // linked.
                        titulo.TesourariaCaixa.AtualizarNumeroCaixaBanco(bco.Numero);
                    }
                }

                return true;
            }
            catch (Exception) { throw; }
        }
        #endregion
    }
}
