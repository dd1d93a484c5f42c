/*
 * Schedules the partial customer export to the VIP e-commerce integration. The job starts
 * disabled, belongs to the VipCommerce group and is not run in parallel. Processar creates the
 * LinearIntegraEcommerce.clsIntegVip COM object, passes it the server, database name and port from
 * Ini, and calls its partial customer export. No e-commerce parameter is checked before the call.
 */
using System;
using MideZo.Core.Model;
using MideZo.Modules.Processamentos.Ecommerce;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using static EvneNex.Repositorio;

namespace MideZo.Modules.Processamentos.VipCommerce
{
    internal sealed class VipCommerceExportaClienteParcial : BaseEcommerce
    {
        public override int Id()
        {
            return 46;
        }

        public override string Descricao()
        {
            return "E-Commerce Linear [XML] - Exportação Parcial de Clientes";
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
            Habilitado = false;
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = false;
            Intervalo = 60; //A cada minuto
            IntervaloErro = 0;
            // With Periodicidade.Segundos, the first run is due one minute after configuration,
            // the same as the interval.
            PrevisaoExecucao = DateTime.Now.AddMinutes(1);
        }

        public override bool Processar()
        {
            try
            {
                dynamic vip = Microsoft.VisualBasic.Interaction.CreateObject("LinearIntegraEcommerce.clsIntegVip");

                // setup runs before the export call on the same object instance. Both names are
                // resolved only at run time.
                vip.setup(Ini.Servidor, Ini.NomeBanco, Ini.PortaBanco);
                vip.Exporta_ClientesParcial();

                return true;
            }
            catch (Exception)
            {
                // Any failure, including one raised inside the COM object, reaches the caller
                // unchanged.
                throw;
            }
        }
    }
}
