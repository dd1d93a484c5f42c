using System;
using LinearMonitorCommons.Model;
using MonitorException = LinearMonitorCommons.MonitorException;

namespace MideZo.Modules.Processamentos.Ecommerce
{
    /// <summary>
    /// Classe processamento do e-commerce de importa DAV
    /// </summary>
    public sealed class EcommerceImportaVendaDAV : BaseEcommerce
    {
        /// <summary>
        /// Recupera o número identificador do processamento
        /// </summary>
        /// <returns></returns>
        public override int Id()
        {
            return 26;
        }

        /// <summary>
        /// Recupera a descrição do processamento
        /// </summary>
        /// <returns></returns>
        public override string Descricao()
        {
            return "E-Commerce Linear [XML] - Importa DAV";
        }

        /// <summary>
        /// Recupera o grupo de processamento correspondente
        /// </summary>
        /// <returns></returns>
        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.IntegracaoEcommerceLinear;
        }

        /// <summary>
        /// Informa se pode ou não executar em paralelo
        /// </summary>
        /// <returns></returns>
        public override bool ExecutaEmParalelo()
        {
            return false;
        }

        /// <summary>
        /// Método para configurar o processamento
        /// </summary>
        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = true;
            Continuo = false;
            // Overrides the base settings: not configurable, an interval of 60, no error interval,
            // and a first run one minute after configuration.
            Periodicidade = MideZo.Core.Model.Periodicidade.Segundos;
            Configuravel = false;
            Intervalo = 60;
            IntervaloErro = 0;
            PrevisaoExecucao = DateTime.Now.AddMinutes(1);
        }

        /// <summary>
        /// Processamento
        /// </summary>
        /// <returns></returns>
        public override bool Processar()
        {
            dynamic linearIntegSite = null;
            try
            {

                linearIntegSite = Microsoft.VisualBasic.Interaction.CreateObject("LinearIntegraEcommerce.clsIntegVip");

                // setup must run before the import, using the server, database and port from Ini.
                linearIntegSite.setup(EvneNex.Repositorio.Ini.Servidor, EvneNex.Repositorio.Ini.NomeBanco, EvneNex.Repositorio.Ini.PortaBanco);

                linearIntegSite.Importa_VendaDAVMideZo();

                return true;
            }
            catch
            {
                throw;
            }
            finally
            {
                // Only the reference is cleared; the COM object is freed when the runtime collects
                // it.
                linearIntegSite = null;
            }
        }
    }
}
