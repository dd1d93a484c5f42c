/*
 * Integration job that pushes price updates for cotações to SGWeb. Executar guards each run with a
 * lock file and two configuration checks, then calls Processar. Processar walks each pending
 * cotação, sends price updates item by item, marks the batch as integrated and reloads the cotação
 * until no items remain. Failures from the checks or from Processar surface as exceptions that
 * Executar passes to processamento.RegistraFalha. processamento.Atualiza is called only after
 * Processar returns true.
 */
using System;
using System.IO;
using System.Reflection;
using System.Collections.Generic;

using EvneNex.DB;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;

using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using MideZo.Model.SGWeb.Cotacao;

namespace MideZo.Modules.Processamentos.SGWeb.CotacaoWeb
{
    /// <summary>
    /// Processamento que dispara a integração de atualização de preço das cotações 
    /// enviadas para o SGWeb para compradores
    /// </summary>
    public sealed class AtualizarPrecoCotacao : BaseProcessamento
    {
        /// <summary>
        /// Código identificador único do processamento
        /// </summary>
        /// <returns>Código identificador único do processamento</returns>
        public override int Id()
        {
            return 51;
        }

        /// <summary>
        /// Descrição do processamento
        /// </summary>
        /// <returns>Descrição resumida do processamento</returns>
        public override string Descricao()
        {
            return "Integração da Atualização de Preço - Cotação SGWeb";
        }
        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.SGWeb;
        }

        /// <summary>
        /// Configurações para primeira execução
        /// </summary>
        public override void OnConfigure()
        {
            this.Habilitado = true;
            this.Continuo = false;
            this.Periodicidade = Periodicidade.Segundos;
            this.Configuravel = true;
            // Intervalo and IntervaloErro are read with the Periodicidade set above, and
            // PrevisaoExecucao puts the first run one day after configuration.
            this.Intervalo = 60;
            this.IntervaloErro = 0;
            this.PrevisaoExecucao = DateTime.Now.AddDays(1);

            this.DependenciaDorvaTro = true;
            this.VersaoDorvaTro = 18_09_00;
        }

        public override void Executar(Processamento processamento)
        {
            try
            {
                // This File.Create overload opens the file without sharing, and DeleteOnClose
                // removes it when the using block ends. A second concurrent run of the same job
                // therefore fails here, and its exception reaches RegistraFalha.
                using (File.Create(MideZo.Core.Pid.Path(this.GetType().Name.ToLower(), true), 1, FileOptions.DeleteOnClose))
                {
                    // Only the value 1 lets the run go on; any other value raises an Alerta
                    // MonitorException that the catch below records as a failure.
                    if (LinearMonitorCommons.Helper.RecuperarParametro<int>("COTACAO_DIGITACAO_WEB") == 1)
                    {
                        if (Cotacao.ExisteConfiguracao())
                        {
                            if (Processar())
                                processamento.Atualiza();
                        }
                        else
                        {
                            throw new MonitorException(@"{""mensagem"": ""Dados para login na integração com o ErpLinear não configurados.""}",
                                   MonitorExceptionEnum.Types.Alerta,
                                   Util.NumeroErroDadosIntegracaoDesconfigurado);
                        }
                    }
                    else
                    {
                        throw new MonitorException(@"Parâmetro COTACAO_DIGITACAO_WEB = 0",
                                    MonitorExceptionEnum.Types.Alerta,
                                    Util.NumeroErroParametroDesconfigurado);
                    }
                }
            }
            catch (Exception ex)
            {
                // Both configuration alerts and errors rethrown by Processar end here, so Executar
                // itself does not throw them.
                processamento.RegistraFalha(ex);
            }
        }

        public override bool Processar()
        {
            try
            {
                List<CotacaoPendente> c = CotacaoPreco.PendentesConsultaPrecoSGWeb();
                // An empty pending list ends the run successfully without building any
                // CotacaoPreco.
                if (c.Count == 0)
                    return true;

                foreach (CotacaoPendente cotacao in c)
                {
                    CotacaoPreco preco = new CotacaoPreco(cotacao.cnpjEmpresa, cotacao.numeroCotacao);

                    if (preco.Content.Itens != null && preco.Content.Itens.Count > 0)
                    {
                        // Each pass sends the current batch, marks it integrated, then rebuilds
                        // CotacaoPreco from the same cnpj and number. The loop keeps going as long
                        // as the reloaded CotacaoPreco still returns items, and ends when it
                        // returns null or zero items.
                        while (preco.Content.Itens != null)
                        {
                            foreach (Itens item in preco.Content.Itens)
                            {
                                // AtualizarPreco takes the company code rather than the cnpj. When
                                // it returns true, Preco and QuantidadeEmbalagem are cleared on
                                // that item before the batch is marked integrated.
                                if (item.AtualizarPreco(cotacao.codigoEmpresa))
                                {
                                    item.Preco = null;
                                    item.QuantidadeEmbalagem = null;
                                }
                            }

                            preco.AtualizarItensIntegradosNoSGWeb();

                            preco = new CotacaoPreco(cotacao.cnpjEmpresa, cotacao.numeroCotacao);

                            if (preco.Content.Itens == null || preco.Content.Itens.Count == 0)
                                break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // The error is logged with this method's identity and rethrown so that Executar
                // records the failure. The final return true is reached only when no exception
                // occurs.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
            return true;
        }
    }
}
