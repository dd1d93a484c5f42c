/*
 * Exports pricing rules through the same late-bound COM object used by the other XML e-commerce
 * jobs. It calls setup with the Ini connection data and then Exporta_RegrasPreco.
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
	public sealed class VipCommerceExportaRegraPrecificacao : BaseEcommerce
	{
		public override int Id()
		{
			return 86;
		}

		public override string Descricao()
		{
			return "E-Commerce Linear [XML] - Exportação das Regras de Preço";
		}

		public override GrupoProcessamento Grupo()
		{
			return GrupoProcessamento.VipCommerce;
		}

		public override void OnConfigure()
		{
			// Disabled by default and configurable, with equal Intervalo and IntervaloErro and a
			// first run one minute after configuration. It does not override ExecutaEmParalelo.
			this.Habilitado = false;
			this.Continuo = false;
			this.Periodicidade = Periodicidade.Segundos;
			this.Configuravel = true;
			this.Intervalo = 3600;
			this.IntervaloErro = 3600;
			this.PrevisaoExecucao = DateTime.Now.AddMinutes(1);
		}

		public override bool Processar()
		{
			try
			{
				dynamic objEcommerce = Microsoft.VisualBasic.Interaction.CreateObject("LinearIntegraEcommerce.clsIntegVip");
				// setup receives the Ini connection values before the export call, in the same
				// order as in the other XML jobs.
				objEcommerce.setup(Ini.Servidor, Ini.NomeBanco, Ini.PortaBanco);
				objEcommerce.Exporta_RegrasPreco();
				return true;
			}
			catch
			{
				throw;
			}
		}
	}
}
