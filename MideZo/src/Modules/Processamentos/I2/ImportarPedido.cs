/*
 * Every fifteen minutes, when the parameter ECOMMERCE_COMPACTAR_ARQUIVO equals 0, loads each I2
 * configuration for the company. For each one it lists the orders available for integration and
 * downloads them one by one. Before the list is fetched, "RETORNO" is appended to the
 * configuration's file directory, and each order gets that configuration assigned before Download
 * runs. The job is registered disabled but configurable, and reports that it does not run in
 * parallel.
 */
using System;
using MideZo.Modules.Processamentos.Ecommerce;
using static LinearMonitorCommons.Helper;
using LinearMonitorCommons.Model;
using LinearMonitorCommons;
using Model = MideZo.Model;
using MideZo.Core;
using MideZo.Core.Model;

namespace MideZo.Modules.Processamentos.I2
{
    public sealed class ImportarPedido : BaseEcommerce
    {
        #region Métodos Públicos

        public override int Id()
        {
            return 57;
        }

        public override string Descricao()
        {
            return "Integração Ecommerce - Importação de Pedidos I2";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.I2Ecommerce;
        }

        public override bool ExecutaEmParalelo()
        {
            return false;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = false; //ECOMMERCE_COMPACTAR_ARQUIVO
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = true;
            Intervalo = 60 * 15;
            IntervaloErro = 0;
            PrevisaoExecucao = DateTime.Now.AddDays(1);
        }

        public override bool Processar()
        {
            try
            {
                if (LinearMonitorCommons.Helper.RecuperarParametro<int>("ECOMMERCE_COMPACTAR_ARQUIVO") == 0)
                {
                    var configuracoes = Model.I2.Configuracao.RecuperaTodasPorEmpresa();

                    foreach (var configuracao in configuracoes)
                    {
                        // The suffix changes the configuration object itself, and no separator is
                        // added, so C:\dir\ becomes C:\dir\RETORNO.
                        configuracao.DiretorioArquivos = configuracao.DiretorioArquivos + "RETORNO";
                        var listaPedidos = Model.I2.ListaPedidos.DisponiveisParaIntegracao(configuracao);

                        foreach (var pedido in listaPedidos.Pedidos)
                        {
                            // Ties each order to the configuration it came from, including the
                            // suffixed directory, before Download is called.
                            pedido.configuracao = configuracao;
                            // An exception from one Download ends the whole run, leaving the
                            // remaining orders and configurations unprocessed.
                            pedido.Download();
                        }
                    }
                }
                else
                {
                    throw new MonitorException("Parâmetro ECOMMERCE_COMPACTAR_ARQUIVO diferente de 0");
                }
            }
            catch (Exception)
            {
                throw;
            }

            // Reached only when nothing threw, which includes the case of no configurations or no
            // orders.
            return true;

        }
        #endregion
    }

}
