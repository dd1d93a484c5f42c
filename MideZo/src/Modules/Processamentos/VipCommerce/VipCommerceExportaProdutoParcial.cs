/*
 * Schedules the partial product export to the VIP e-commerce integration. Unlike the customer and
 * classification exports, this job starts enabled and runs on a 12-hour interval. Processar
 * creates the LinearIntegraEcommerce.clsIntegVip COM object, configures it with the server,
 * database name and port from Ini, and calls Exporta_ProdParcial. The class is public, while its
 * sibling exports are internal.
 */
using System;
using MideZo.Core.Model;
using MideZo.Modules.Processamentos.Ecommerce;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using static EvneNex.Repositorio;

namespace MideZo.Modules.Processamentos.VipCommerce
{
    public sealed class VipCommerceExportaProdutoParcial : BaseEcommerce
    {
        public override int Id()
        {
            return 24;
        }

        public override string Descricao()
        {
            return "E-Commerce Linear [XML] - Exportação Produto Parcial";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.VipCommerce;
        }

        public override bool ExecutaEmParalelo()
        {
            return false;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = true;
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = false;
            Intervalo = 43200; //A cada 12 horas
            IntervaloErro = 0;
            // 43200 seconds is 12 hours, so the first run waits a full interval instead of
            // starting right after configuration.
            PrevisaoExecucao = DateTime.Now.AddSeconds(43200);
        }

        public override bool Processar()
        {
            try
            {
                dynamic vip = Microsoft.VisualBasic.Interaction.CreateObject("LinearIntegraEcommerce.clsIntegVip");

                // setup must precede Exporta_ProdParcial on the same instance. A fresh COM object
                // is created on each run.
                vip.setup(Ini.Servidor, Ini.NomeBanco, Ini.PortaBanco);
                vip.Exporta_ProdParcial();

                return true;
            }
            catch (Exception)
            {
                // Rethrows the original exception unchanged.
                throw;
            }
        }
    }
}
