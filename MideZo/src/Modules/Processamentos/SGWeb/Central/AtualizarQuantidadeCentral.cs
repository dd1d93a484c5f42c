/*
 * Job that pulls quantity updates from the business central in batches and applies them item by
 * item. On each pass Processar builds a new CentralQuantidade and applies every item's quantity.
 * It clears two fields on the items that succeeded and then reports the batch back through
 * AtualizarItensIntegradosNoSGWeb. It repeats while the batch's pagination reports another page.
 * If no central configuration exists, it throws an alert.
 */
#region Usings
using MideZo.Model.SGWeb.Central;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
#endregion

namespace MideZo.Modules.Processamentos.SGWeb.Central
{
    public sealed class AtualizarQuantidadeCentral : Core.Modules.Processamentos.BaseProcessamento
    {
        #region Methods

        public override int Id()
        {
            return 54;
        }
        public override string Descricao()
        {
            return "Integração da Atualização da Quantidade - Central de Negócios SGWeb";
        }
        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.SGWeb;
        }
        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = false;
            Continuo = false;
            Periodicidade = Core.Model.Periodicidade.Segundos;
            Configuravel = true;
            // Read in seconds, 60 means one run a minute.
            Intervalo = 60;
            IntervaloErro = 0;
            PrevisaoExecucao = DateTime.Now.AddDays(1);
            DependenciaDorvaTro = true;
            VersaoDorvaTro = 180900;
        }

        public override bool Processar()
        {
            try
            {
                if (CentralNegocios.ExisteConfiguracao())
                {
                    CentralQuantidade consulta = null;
                    do
                    {
                        // A new CentralQuantidade is created on every pass, and its Content is
                        // read straight after with no other call in between.
                        consulta = new CentralQuantidade();
                        // A null item list ends the whole job at once with true, and nothing is
                        // reported back for that pass.
                        if (consulta.Content.Itens == null)
                            return true;

                        foreach (var item in consulta.Content.Itens)
                        {
                            // Only items whose AtualizarQuantidade returns true have
                            // QuantidadeSolicitada and CodigoCondicaoPagamento set to null. Failed
                            // items keep both values when the batch is reported.
                            if (item.AtualizarQuantidade())
                            {
                                item.QuantidadeSolicitada = null;
                                item.CodigoCondicaoPagamento = null;
                            }
                        }

                        // This is called once per batch, after every item in it has been attempted
                        // and before the pagination check that decides whether another pass runs.
                        consulta.AtualizarItensIntegradosNoSGWeb();

                    } while (consulta.Content.Paginacao.HasNextPage);
                }
                else
                {
                    throw new MonitorException(
                   "{\"mensagem\": \"Dados para login na integração com o ErpLinear não configurados.\"}",
                   MonitorExceptionEnum.Types.Alerta, Util.NumeroErroDadosIntegracaoDesconfigurado);
                }
            }
            catch (Exception)
            {
                throw;
            }
            return true;
        }
        #endregion
    }
}
