/*
 * Daily job that settles the receivables linked to lot items. Executar guards the run with the pid
 * file and checks the FIN_LOTE_PROCESSAR switch. Only then does it call Processar and mark the run
 * with Atualiza. Processar optionally writes a CaixaBanco entry for each item, then stamps the
 * receivable with the lot's bank and deposit date and saves it.
 */
using System;
using System.Linq;
using MideZo.Core.Model;
using MideZo.Core;
using MideZo.Core.Modules.Processamentos;
using System.IO;
using LinearMonitorCommons.Model;
using LinearMonitorCommons;
using MideZo.Model;

namespace MideZo.Modules.Processamentos
{
    public sealed class ProcessaLotes : BaseProcessamento
    {
        public override int Id()
        {
            return 14;
        }

        public override string Descricao()
        {
            return "Processa Lotes";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Manutencao;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();

            Habilitado = true;
            Continuo = false;
            Periodicidade = Core.Model.Periodicidade.Diaria;
            Configuravel = true;
            Intervalo = 0;
            IntervaloErro = 0;
            PrevisaoExecucao = Helper.SetTime(DateTime.Now.AddDays(1), 1, 0, 0);
        }

        /// <summary>
        /// Executar is overridden so the parameter check and the pid-file guard wrap Processar.
        /// Errors are recorded on processamento and not rethrown.
        /// </summary>
        public override void Executar(Processamento processamento)
        {
            try
            {
                // Same exclusive pid-file guard as ProcessaCheques, keyed by the lowercased class
                // name.
                using (File.Create(Pid.Path(GetType().Name.ToLower()), 1, FileOptions.DeleteOnClose))
                {
                    // The comparison is exact and case-sensitive. Any value other than "SIM" fails
                    // the run.
                    if (Helper.RecuperarParametro<string>("FIN_LOTE_PROCESSAR") == "SIM")
                    {
                        // Processar always returns true, so Atualiza runs whenever no exception
                        // was thrown.
                        if (Processar()) processamento.Atualiza();
                    }
                    else
                    {
                        // This exception is caught below and recorded as a failure. Atualiza is
                        // not called.
                        throw new MonitorException("Parâmetro FIN_LOTE_PROCESSAR = NAO");
                    }
                }
            }
            catch (Exception e)
            {
                // Atualiza is skipped on every failure.
                processamento.RegistraFalha(e);
            }
        }

        public override bool Processar()
        {
            try
            {
                // The flag is read once per run and applies to every item.
                bool GeracaoCaixaBanco = Helper.RecuperarParametro<string>("FIN_CHQ_GERACAIXABANCO") == "SIM";

                // Items without a linked receivable are skipped entirely.
                foreach (var item in MideZo.Model.LoteItem.ItensProcessamento().Where(item => item.ContasReceber != null))
                {
                    // The lookup by receivable number and company keeps a rerun from writing a
                    // second bank movement for the same item.
                    if ((GeracaoCaixaBanco) && (CaixaBanco.Localizar(item.ContasReceber.Numero, item.Lote.EmpresaCodigo) == null))
                    {
                        // Here the bank movement is written before the receivable is saved, the
                        // reverse order of ProcessaCheques.
                        new CaixaBanco
                        {
                            // The bank comes from each item's lot, not from a per-company
                            // parameter.
                            BancoCodigo = item.Lote.BancoCodigo,
                            Documento = item.ContasReceber.Documento,
                            Data = Helper.DataSistema(),
                            RecPag = 'E',
                            Historico = $"Processamento Lote nr. {item.Lote.Numero}",
                            Valor = item.ContasReceber.ValorLiquido,
                            NaturezaCodigo = item.ContasReceber.NaturezaCodigo,
                            TipoMovimentacao = "4",
                            DataDocumento = Helper.DataSistema(),
                            ContasReceberNumero = item.ContasReceber.Numero,
                            ContasReceberParcela = item.ContasReceber.Parcela,
                            EmpresaCodigo = item.Lote.EmpresaCodigo,
                            CentroCustoCodigo = item.ContasReceber.CentroCustoCodigo,
                            DataDigitacao = Helper.DataSistema()
                        }.Gravar();
                    }

                    ContasReceber cheque = item.ContasReceber;
                    cheque.Databaixa = Helper.DataSistema();
                    cheque.BancoCodigo = item.Lote.BancoCodigo;
                    cheque.NumeroCheque = "";
                    cheque.Juros = 0;
                    cheque.Motivo = $"Processamento Lote nr. {item.LoteNumero}";
                    cheque.Multa = 0;
                    cheque.Recto = "0";
                    // The cheque date is the lot's deposit date, not the system date used
                    // elsewhere in this block.
                    cheque.DataCheque = item.Lote.DataDeposito;
                    cheque.Desconto = 0;
                    cheque.DataDevolucaoCheque = null;

                    // The receivable is saved after its bank movement. If this save fails, the
                    // movement already exists, and the Localizar check keeps a rerun from writing
                    // it twice.
                    cheque.Gravar();
                }
            }
            catch (Exception)
            {
                throw;
            }
            // Reached only after every item is saved. An exception partway through leaves the
            // earlier items already saved.
            return true;
        }
    }
}
