/*
 * For each active SmartTEF branch, this job gets an auth token and then sends that branch's new
 * sales through SmartTEFNewItem, using one database connection for the whole run. Executar calls
 * Processar and calls Atualiza on the processing record only when Processar returns true.
 * Processar either returns true or throws, and Executar records any exception on the record
 * instead of passing it on. An AggregateException is flattened into one message that lists every
 * inner exception, and any other exception is rethrown unchanged.
 */
using MideZo.Model.POSControle;
using System;
using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using LinearMonitorCommons.Model;
using EvneNex.DB;
using System.Data;
using Newtonsoft.Json;
using LinearMonitorCommons;

namespace MideZo.Modules.Processamentos.POSControle {
    /// <summary>
    /// Sends sales for each active branch. Runs every 10 seconds, not in parallel, off by default.
    /// </summary>
    public sealed class SmartTEF : BaseProcessamento {
        public override int Id()
        {
            return 125;
        }

        public override string Descricao() {
            return "SmartTEF - Envio de Vendas";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.POSControle;
        }

        public override bool ExecutaEmParalelo()
        {
            return false;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = false;
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = true;
            Intervalo = 10;
            IntervaloErro = 0;
            // The first run is planned one minute after configuration, not one interval later.
            PrevisaoExecucao = DateTime.Now.AddMinutes(1);
        }

        public override void Executar(Core.Model.Processamento processamento) {
            try {
                if (Processar()) {
                    processamento.Atualiza();
                }
            } catch (Exception ex) {
                // The exception is recorded and swallowed here, so the caller of Executar never
                // sees it.
                if (processamento != null) {
                    processamento.RegistraFalha(ex);
                }

            }
        }

        public override bool Processar() {
            try {
                // A single replica connection serves every branch in this run and is disposed at
                // the end.
                using (IDbConnection db = DBHelper.ConexaoBD(BancoConexao.velrivel)) {
                    foreach (var item in SmartTEFFiliais.Ativos(db))
                    {
                        // An empty token aborts the whole run at that branch. Later branches wait
                        // for the next cycle.
                        if (SmartTEFAuth.Auth(item.Filial, db).Equals(""))
                        {
                            // The exception carries type Erro and code 999. It leaves the using
                            // block, so the connection is still disposed before Executar records
                            // the failure.
                            throw new MonitorException("Falha aquisição de Token Auth.", MonitorExceptionEnum.Types.Erro, 999);
                        }
                        else
                        { 
                            SmartTEFNewItem.NewItem(item.Filial, db);
                        }
                    }
                }

                return true;
            }
            catch (AggregateException ex)
            {
                string msgErro = "";

                foreach (var item in ex.InnerExceptions)
                {
                    // Each inner exception adds one block with its message, inner exception and
                    // stack trace, ending in two newlines. For example, two inner failures give
                    // two blocks.
                    msgErro += string.Format("Mensagem: {0} | Inner: {1} | Stack: {2} \n\n", item.Message, item.InnerException, item.StackTrace);
                }

                // The message holds every inner exception, but only the aggregate's first inner
                // exception is attached as InnerException.
                throw new Exception(msgErro, ex.InnerException);
            }
            catch (Exception)
            {
                // Rethrowing with a bare throw keeps the original stack trace for Executar to
                // record.
                throw;
            }
        }
    }
}
