/*
 * Runs the VIP e-commerce export of the merchandising classification as a scheduled job in the
 * VipCommerce group that is not run in parallel. Processar first checks an e-commerce switch
 * parameter. It then creates the LinearIntegraEcommerce.clsIntegVip COM object, passes it the
 * server, database name and port from Ini, and asks it to export. OnConfigure applies the base
 * configuration and then sets the schedule fields.
 */
using System;
using MideZo.Core.Model;
using MideZo.Modules.Processamentos.Ecommerce;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using static EvneNex.Repositorio;

namespace MideZo.Modules.Processamentos.VipCommerce
{
    internal sealed class VipCommerceExportaClassifMercadologica : BaseEcommerce
    {
        public override int Id()
        {
            return 45;
        }

        public override string Descricao()
        {
            return "E-Commerce Linear [XML] - Exportação de Classificação Mercadológica";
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
            // Called first so the values set below are the ones that stand, whatever the base
            // assigns.
            base.OnConfigure();
            Habilitado = false;
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = false;
            Intervalo = 60; //A cada minuto
            IntervaloErro = 0;
            // First run falls due one minute after OnConfigure, matching the 60-second Intervalo.
            PrevisaoExecucao = DateTime.Now.AddMinutes(1);
        }

        public override bool Processar()
        {
            try
            {
                // ECOMMERCE_HABILITADO replaces this key whenever it exists. For example, with
                // ECOMMERCE_HABILITADO = 1 and PROD_ECOMMERCE = 2, the check below still throws,
                // because only the first is read.
                var chave = "PROD_ECOMMERCE";

                if (Helper.ParametroExiste("ECOMMERCE_HABILITADO"))
                {
                    chave = "ECOMMERCE_HABILITADO";
                }

                if (Helper.RecuperarParametro<int>(chave) != 2)
                {
                    throw new MonitorException("Parâmetro " + chave + " diferente de 2", MonitorExceptionEnum.Types.Erro);
                }

                // Late-bound COM object, so setup and the export method are resolved only at run
                // time. setup is called before the export.
                dynamic vip = Microsoft.VisualBasic.Interaction.CreateObject("LinearIntegraEcommerce.clsIntegVip");

                vip.setup(Ini.Servidor, Ini.NomeBanco, Ini.PortaBanco);
                vip.Exporta_ClassifMercadologica();

                return true;
            }
            catch (Exception)
            {
                // Rethrows unchanged, so the caller gets the original exception and stack trace.
                throw;
            }
        }
    }
}
