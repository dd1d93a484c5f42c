/*
 * For each active SmartTEF branch, this job gets an auth token and then queries the receipt status
 * of that branch's sent sales through SmartTEFGetStatus. All branches share one database
 * connection for the run. After every branch has been handled, it purges old rows from
 * smarttef_vendas and smarttef_vendas_pagamentos. Executar calls Processar and updates the
 * processing record only on success, and it records any failure on the record instead of throwing
 * it.
 */
using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using MideZo.Model.POSControle;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
using System.Data;
using EvneNex.DB;

namespace MideZo.Modules.Processamentos.POSControle {
    /// <summary>
    /// Checks receipt status of sent sales for each active branch, every 180 seconds. Off by
    /// default.
    /// </summary>
    public sealed class SmartTefConsultaRecebimentos : BaseProcessamento {
        /// <summary>
        /// Id 133 sets this job apart from SmartTEF's 125 in the same POSControle group.
        /// </summary>
        public override int Id() => 133;

        public override string Descricao() {
            return "SmartTEF - Consulta Recebimento Vendas";
        }

        public override GrupoProcessamento Grupo() {
            return GrupoProcessamento.POSControle;
        }

        public override bool ExecutaEmParalelo() {
            return false;
        }

        public override void OnConfigure() {
            base.OnConfigure();
            Habilitado = false;
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = true;
            Intervalo = 180;
            IntervaloErro = 0;
            // The first run is planned one minute after configuration rather than one interval
            // later.
            PrevisaoExecucao = DateTime.Now.AddMinutes(1);
        }

        public override void Executar(Core.Model.Processamento processamento) {
            try {
                // Processar returns true only after the branch loop and both purges complete.
                // Otherwise it throws into the catch below.
                if (this.Processar()) {
                    processamento.Atualiza();
                }
            } catch (Exception ex) {
                if (processamento != null) {
                    processamento.RegistraFalha(ex);
                }
            }
        }

        public override bool Processar() {
            try {
                using (IDbConnection db = DBHelper.ConexaoBD(BancoConexao.velrivel)) {
                    foreach (var item in SmartTEFFiliais.Ativos(db)) {
                        // An empty token aborts the run, so the purge below only happens when
                        // every branch authenticated.
                        if (SmartTEFAuth.Auth(item.Filial, db).Equals("")) {
                            // Throwing leaves the using block, so the connection is disposed and
                            // neither purge statement runs.
                            throw new MonitorException("Falha aquisição de Token Auth.", MonitorExceptionEnum.Types.Erro, 999);
                        } else {
                            SmartTEFGetStatus.GetStatus(item.Filial, db);
                        }
                    }
                    // Sales are purged after 90 days only when their status is 2. Payments are
                    // purged after 90 days whatever their status.
                    DBHelper.ExecutaInstrucaoSQL("delete from smarttef_vendas where data <= date((now() - interval 90 day)) and status = 2");
                    // Both cutoffs are whole dates. On day D, rows dated on D minus 90 or earlier
                    // are removed, and a row dated D minus 89 stays.
                    DBHelper.ExecutaInstrucaoSQL("delete from smarttef_vendas_pagamentos where dtpagamento <= date((now() - interval 90 day))");
                }

                return true;
            } catch (AggregateException ex) {
                string msgErro = "";

                foreach (var item in ex.InnerExceptions) {
                    // Each inner exception adds one block with its message, inner exception and
                    // stack trace, ending in a blank line.
                    msgErro += string.Format("Mensagem: {0} | Inner: {1} | Stack: {2} \n\n", item.Message, item.InnerException, item.StackTrace);
                }

                // Only the first inner exception is attached as InnerException, and the others
                // survive only in the message text.
                throw new Exception(msgErro, ex.InnerException);
            } catch (Exception) {
                // Any other exception reaches Executar unchanged, stack trace included.
                throw;
            }
        }
    }
}
