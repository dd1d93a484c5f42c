/*
 * Scheduled job that exports pending "cotacao" queue entries while holding a lock file. Executar
 * requires the parameter COTACAO_DIGITACAO_WEB to equal 1 and a quotation configuration to exist.
 * If either check fails, it throws an alert that becomes a recorded run failure. Processar
 * deserializes each entry into a Cotacao, loads suppliers, items and items to delete, and then
 * integrates it. Serialization errors are logged per entry and restart the pass; other errors are
 * logged and rethrown.
 */
#region Usings
using MideZo.Model.SGWeb.Cotacao;
using LinearMonitorCommons.Model;
using System;
using System.IO;
using LinearMonitorCommons;
using MideZo.Core.Model;
using System.Reflection;
using System.Runtime.Serialization;
using EvneNex.DB;
using Cotacao = MideZo.Model.SGWeb.Cotacao.Cotacao;
#endregion

namespace MideZo.Modules.Processamentos.SGWeb.CotacaoWeb
{
    public sealed class ExportarDadosCotacao : Core.Modules.Processamentos.BaseProcessamento
    {
        #region Fields
        /// <summary>
        /// This table name is passed to Erro when a queue entry cannot be deserialized.
        /// </summary>
        private const string NomeTabela = "cotacao_sgweb";
        #endregion
        #region Methods
        public override int Id()
        {
            return 48;
        }
        public override string Descricao()
        {
            return "Integração Cotação SGWeb";
        }
        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.SGWeb;
        }
        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = true;
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = true;
            // Read in seconds, 15 makes this the most frequent of these jobs. It is also enabled
            // by default.
            Intervalo = 15;
            IntervaloErro = 0;
            PrevisaoExecucao = DateTime.Now.AddDays(1);
            DependenciaDorvaTro = true;
            VersaoDorvaTro = 180900;
        }
        public override void Executar(Core.Model.Processamento processamento)
        {
            try
            {
                // File.Create opens the lock file with no sharing, so an overlapping run throws
                // here and RegistraFalha records it. DeleteOnClose removes the file when the run
                // ends.
                using (File.Create(Core.Pid.Path(GetType().Name.ToLower(), true), 1, FileOptions.DeleteOnClose))
                {
                    // Any value other than 1 skips processing and raises the parameter alert
                    // below.
                    if (Helper.RecuperarParametro<int>("COTACAO_DIGITACAO_WEB") == 1)
                    {
                        if (Model.SGWeb.Cotacao.Cotacao.ExisteConfiguracao())
                        {
                            if (Processar())
                            {
                                processamento.Atualiza();
                            }
                        }
                        else
                        {
                            // Both alerts are thrown inside the using block, so the lock file is
                            // released before the catch records them with RegistraFalha.
                            throw new MonitorException(
                               "{\"mensagem\": \"Dados para login na integração com o ErpLinear não configurados.\"}",
                               MonitorExceptionEnum.Types.Alerta, Util.NumeroErroDadosIntegracaoDesconfigurado);
                        }
                    }
                    else
                    {
                        throw new MonitorException("Parâmetro COTACAO_DIGITACAO_WEB = 0",
                                                    MonitorExceptionEnum.Types.Alerta,
                                                    Util.NumeroErroParametroDesconfigurado);
                    }
                }
            }
            catch (Exception e)
            {
                processamento.RegistraFalha(e);
            }
        }

        public override bool Processar()
        {
            // id always holds the entry being processed, so the SerializationException handler
            // logs the right one. It is 0 if no entry has been read yet.
            long id = 0;
            try
            {
                foreach (var fila in FilaSGWeb.IntegracoesPendentes("cotacao"))
                {
                    id = fila.Id;
                    var cotacao = fila.Json.DeserializeJSon<Cotacao>();
                    // Suppliers, items and items to delete are all loaded from the same queue
                    // entry before Integrar runs, and Integrar also receives that entry.
                    cotacao.CarregarFornecedores(fila);
                    cotacao.CarregarItens(fila);
                    cotacao.CarregarItensExcluir(fila);
                    cotacao.Integrar(fila);
                }
            }
            catch (SerializationException e)
            {
                new Model.SGWeb.Erro(NomeTabela).Registrar(id, e);
                // The recursive call re-reads the pending queue from the start. Its result is
                // ignored, and this call returns true.
                Processar();
            }
            catch (Exception e1)
            {
                // Other failures are logged through TrataErroLog with the current method and then
                // rethrown, so Executar also records them as a run failure.
                DBHelper.TrataErroLog(e1, MethodBase.GetCurrentMethod());
                throw;
            }
            return true;
        }

        #endregion
    }
}
