/*
 * Exports catalog data to the VipCommerce API in a fixed sequence. After confirming configuration
 * and calling CriarEstruturaApi, it integrates pending departamentos, seções, categorias, unidades
 * de medida, produtos and volumes. Each item is integrated inside its own try block, so a failure
 * is passed to TrataErro.Excecao while the rest of that list and the later stages still run. Only
 * missing configuration stops the run, as an Alerta MonitorException.
 */
using System;
using MideZo.Core.Model;
using MideZo.Model;
using MideZo.Model.VipCommerce.Api;
using MideZo.Model.VipCommerce.Api.Mercadologico;
using MideZo.Model.VipCommerce.Api.UnidadeMedida;
using MideZo.Model.VipCommerce.Api.Volume;
using MideZo.Modules.Processamentos.Ecommerce;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using EvneNex;

namespace MideZo.Modules.Processamentos.VipCommerce.Api
{
	public sealed class ExportaProdutosApi : BaseEcommerce
	{
		public override int Id()
		{
			return 77;
		}

		public override string Descricao()
		{
			return "Integração Vip Ecommerce API - Exportação de Produtos";
		}

		public override GrupoProcessamento Grupo()
		{
			return GrupoProcessamento.VipCommerce;
		}

		public override bool ExecutaEmParalelo()
		{
			// Returning true lets this job run in parallel, unlike the XML jobs in this group that
			// return false.
			return true;
		}

		public override void OnConfigure()
		{
			Habilitado = false;
			Continuo = false;
			Periodicidade = Periodicidade.Segundos;
			Configuravel = true;
			Intervalo = 600;
			IntervaloErro = 600;
			PrevisaoExecucao = DateTime.Now.AddMinutes(1);
		}

		public override bool Processar()
		{
			try
			{
				if (Integracao.VipCommerceApiConfigurado())
				{
					// Runs before any entity loop, on every run where the API configuration
					// exists.
					ProdutoVipCommerce.CriarEstruturaApi();

					#region Mercadologico

					// Departamentos, seções and categorias fetch pending rows through a fresh
					// instance, while unidades, produtos and volumes use a static
					// RecuperaPendentes.
					DepartamentoVipCommerce departamento = new DepartamentoVipCommerce();
					foreach (DepartamentoVipCommerce item in departamento.RecuperaPendentes())
					{
						try
						{
							item.Integrar();
						}
						catch (Exception ex)
						{
							TrataErro.Excecao(ex);
						}
					}

					SecaoVipCommerce secao = new SecaoVipCommerce();
					foreach (SecaoVipCommerce item in secao.RecuperaPendentes())
					{
						try
						{
							item.Integrar();
						}
						catch (Exception ex)
						{
							TrataErro.Excecao(ex);
						}
					}

					CategoriaVipCommerce categoria = new CategoriaVipCommerce();
					foreach (CategoriaVipCommerce item in categoria.RecuperaPendentes())
					{
						try
						{
							item.Integrar();
						}
						catch (Exception ex)
						{
							TrataErro.Excecao(ex);
						}
					}

					#endregion

					#region Unidade de Medida

					foreach (UnidadeVipCommerce unidade in UnidadeVipCommerce.RecuperaPendentes())
					{
						try
						{
							unidade.Integrar();
						}
						catch (Exception ex)
						{
							TrataErro.Excecao(ex);
						}
					}

					#endregion

					#region Produtos

					foreach (ProdutoVipCommerce produto in ProdutoVipCommerce.RecuperaPendentes())
					{
						try
						{
							produto.Integrar();
						}
						catch (Exception ex)
						{
							TrataErro.Excecao(ex);
						}
					}

					// Called after the product loop even when some products failed, because each
					// failure was already caught inside the loop. Volumes are integrated only
					// after this timestamp is written.
					ProdutoVipCommerce.AtualizarDataHoraUltimoProcessamento();

					#endregion

					#region Volumes

					foreach (VolumeVipCommerce volume in VolumeVipCommerce.RecuperaPendentes())
					{
						try
						{
							volume.Integrar();
						}
						catch (Exception ex)
						{
							TrataErro.Excecao(ex);
						}
					}
					#endregion

					return true;
				}
				else
				{
					// Thrown from inside the try, the catch below rethrows it unchanged to the
					// caller.
					throw new LinearMonitorCommons.MonitorException("Não existe configuração para a API VipCommerce em Utilitários> Integrações> Cadastro de Configuração.",
						LinearMonitorCommons.MonitorExceptionEnum.Types.Alerta,
						Util.NumeroErroParametroDesconfigurado);
				}
			}
			catch (Exception)
			{
				throw;
			}
		}
	}
}
