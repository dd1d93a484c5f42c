/*
 * Runs the sale-return export of the legacy XML e-commerce integration. It calls
 * Exporta_RetornoVendaLinearMonitor on the late-bound COM object after configuring it with the Ini
 * server, database name and port.
 */
using System;

using EvneNex.DB;
using static EvneNex.Repositorio;

using LinearMonitorCommons;
using LinearMonitorCommons.Model;

using MideZo.Core.Model;
using MideZo.Modules.Processamentos.Ecommerce;

namespace MideZo.Modules.Processamentos.VipCommerce
{
	public sealed class VipCommerceRetornoVenda : BaseEcommerce
	{
		public override int Id()
		{
			return 25;
		}

		public override string Descricao()
		{
			return "E-Commerce Linear [XML] - Retorno Venda";
		}

		public override GrupoProcessamento Grupo()
		{
			return GrupoProcessamento.VipCommerce;
		}

		public override bool ExecutaEmParalelo()
		{
			// Unlike ExportaProdutosApi, this job returns false here, so it does not run in
			// parallel.
			return false;
		}

		public override void OnConfigure()
		{
			// Enabled by default but not configurable. IntervaloErro is 0 while Intervalo is 60,
			// with the first run one minute after configuration.
			this.Habilitado = true;
			this.Continuo = false;
			this.Periodicidade = Periodicidade.Segundos;
			this.Configuravel = false;
			this.Intervalo = 60;
			this.IntervaloErro = 0;
			this.PrevisaoExecucao = DateTime.Now.AddMinutes(1);
		}

		public override bool Processar()
		{
			try
			{
				// Any COM or late-binding error propagates to the caller, since the catch only
				// rethrows it.
				dynamic objEcommerce = Microsoft.VisualBasic.Interaction.CreateObject("LinearIntegraEcommerce.clsIntegVip");
				objEcommerce.setup(Ini.Servidor, Ini.NomeBanco, Ini.PortaBanco);
				objEcommerce.Exporta_RetornoVendaLinearMonitor();
				return true;
			}
			catch (Exception)
			{
				throw;
			}
		}
	}

}
