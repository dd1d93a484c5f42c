/*
 * Runs the full product export of the legacy XML e-commerce integration. It creates the COM object
 * LinearIntegraEcommerce.clsIntegVip through late binding, configures it with the server, database
 * name and port from Ini, and calls Exporta_ProdTotal.
 */
using System;

using EvneNex.DB;
using static EvneNex.Repositorio;

using LinearMonitorCommons;
using LinearMonitorCommons.Model;

using MideZo.Core.Model;
using MideZo.Model.VipCommerce.Api.Volume;
using MideZo.Modules.Processamentos.Ecommerce;

namespace MideZo.Modules.Processamentos.VipCommerce
{
	public sealed class VipCommerceExportaProdutoTotal : BaseEcommerce
	{
		public override int Id()
		{
			return 23;
		}

		public override string Descricao()
		{
			return "E-Commerce Linear [XML] - Exportação Produto Total";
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
			// base.OnConfigure runs first, so only the fields set after it are overridden and
			// PrevisaoExecucao keeps whatever the base left. This job uses daily periodicity, is
			// not configurable and does not run in parallel.
			base.OnConfigure();
			this.Habilitado = true;
			this.Continuo = false;
			this.Periodicidade = Periodicidade.Diaria;
			this.Configuravel = false;
			this.Intervalo = 0;
			this.IntervaloErro = 0;
		}

		public override bool Processar()
		{
			try
			{
				// CreateObject resolves the ProgID at run time, and members on the dynamic result
				// are bound only when called. A missing registration or member therefore surfaces
				// as an exception that propagates out of Processar.
				dynamic objEcommerce = Microsoft.VisualBasic.Interaction.CreateObject("LinearIntegraEcommerce.clsIntegVip");
				objEcommerce.setup(Ini.Servidor, Ini.NomeBanco, Ini.PortaBanco);
				objEcommerce.Exporta_ProdTotal();
				return true;
			}
			catch (Exception)
			{
				throw;
			}
		}
	}
}
