/*
 * Schedules the full customer export to the VIP e-commerce integration. The job starts disabled,
 * belongs to the VipCommerce group and is not run in parallel. Processar creates the
 * LinearIntegraEcommerce.clsIntegVip COM object, passes it the server, database name and port from
 * Ini, and calls Exporta_Clientes. It has the same shape as the partial export, differing only in
 * Id, description and the export method called.
 */
using System;
using MideZo.Core.Model;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using MideZo.Modules.Processamentos.Ecommerce;
using static EvneNex.Repositorio;

namespace MideZo.Modules.Processamentos.VipCommerce
{
    internal sealed class VipCommerceExportaClienteTotal : BaseEcommerce
    {
        public override int Id()
        {
            return 47;
        }

        public override string Descricao()
        {
            return "E-Commerce Linear [XML] - Exportação Total de Clientes";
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
            // First run is due one minute after configuration. With IntervaloErro = 0, no separate
            // retry delay is set.
            PrevisaoExecucao = DateTime.Now.AddMinutes(1);
        }

        public override bool Processar()
        {
            try
            {
                dynamic vip = Microsoft.VisualBasic.Interaction.CreateObject("LinearIntegraEcommerce.clsIntegVip");

                // Late-bound, so a misspelled member fails only when Processar runs, not at
                // compile time.
                vip.setup(Ini.Servidor, Ini.NomeBanco, Ini.PortaBanco);
                vip.Exporta_Clientes();

                return true;
            }
            catch (Exception)
            {
                // Exceptions are rethrown as they are, keeping their stack trace for the caller.
                throw;
            }
        }
    }
}
