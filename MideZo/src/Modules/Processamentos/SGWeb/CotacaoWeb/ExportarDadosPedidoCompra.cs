/*
 * Scheduled job that exports pending "pedido_compra" queue entries while holding a lock file. Like
 * the quotation job, it requires COTACAO_DIGITACAO_WEB to equal 1 and a quotation configuration to
 * exist, and otherwise throws an alert that becomes a recorded run failure. Processar deserializes
 * each entry into a PedidoCompra, loads its item from the entry and integrates it. Any exception
 * is logged and rethrown.
 */
#region Usings
using MideZo.Model.SGWeb.Cotacao;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
using System.IO;
using MideZo.Model;
using System.Reflection;
using MideZo.Core.Model;
using EvneNex.DB;
#endregion

namespace MideZo.Modules.Processamentos.SGWeb.CotacaoWeb
{
    public sealed class ExportarDadosPedidoCompra : Core.Modules.Processamentos.BaseProcessamento
    {
        #region Methods
        public override int Id()
        {
            return 49;
        }

        public override string Descricao()
        {
            return "Integração Pedido de Compra - Cotação SGWeb";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.SGWeb;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();
            // It is enabled by default. Read in seconds, 20 gives a short cycle.
            Habilitado = true;
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = true;
            Intervalo = 20;
            IntervaloErro = 0;
            PrevisaoExecucao = DateTime.Now.AddDays(1);
            DependenciaDorvaTro = true;
            VersaoDorvaTro = 180900;
        }

        public override void Executar(Core.Model.Processamento processamento)
        {
            try
            {
                // File.Create opens the lock file with no sharing, so an overlapping run fails
                // here and RegistraFalha records it. DeleteOnClose removes the file when the run
                // ends.
                using (File.Create(Core.Pid.Path(GetType().Name.ToLower(), true), 1, FileOptions.DeleteOnClose))
                {
                    // Any parameter value other than 1 stops the run before Processar with an
                    // alert-type failure.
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
                            // This exception is thrown inside the using block, so the lock file is
                            // deleted before the catch records it.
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
            try
            {
                // Only entries tagged "pedido_compra" are read. Quotation entries go through the
                // "cotacao" job.
                foreach (var fila in FilaSGWeb.IntegracoesPendentes("pedido_compra"))
                {
                    var item = fila.Json.DeserializeJSon<MideZo.Model.SGWeb.Cotacao.PedidoCompra>();
                    // CarregarItem must run before Integrar, and both receive the same queue
                    // entry.
                    item.CarregarItem(fila);
                    item.Integrar(fila);
                }
            }
            catch (Exception e1)
            {
                // There is no separate SerializationException branch here. A malformed entry is
                // logged, rethrown and ends the whole run, and the remaining entries wait for the
                // next run.
                DBHelper.TrataErroLog(e1, MethodBase.GetCurrentMethod());
                throw;
            }
            return true;
        }

        #endregion
    }
}
