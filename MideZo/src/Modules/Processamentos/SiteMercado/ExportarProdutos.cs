/*
 * Exports product queue data to Site Mercado for each configured integration record with a
 * non-empty IdCliente. It sends one request per filial and settles every queued record by that
 * single response.
 */
using System;
using System.Collections.Generic;

using System.Linq;
using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using MideZo.Model;
using MideZo.Model.SiteMercado;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;

namespace MideZo.Modules.Processamentos.SiteMercado
{
	public sealed class ExportarProdutos : BaseProcessamento
	{
		public override int Id()
		{
			return 75;
		}

		public override string Descricao()
		{
			return "Integração de Produtos - Site Mercado";
		}

		public override GrupoProcessamento Grupo()
		{
			return GrupoProcessamento.SiteMercadoIfood;
		}

		public override void OnConfigure()
		{
			Habilitado = false;
			Continuo = false;
			Periodicidade = Periodicidade.Segundos;
			Configuravel = true;
			Intervalo = 3600;
			IntervaloErro = 3600;
			PrevisaoExecucao = DateTime.Now.AddDays(1);
		}

		public override bool Processar()
		{
			try
			{
				//recupera integração campos para usuário
				IEnumerable<Integracao> integracao = Integracao.RecuperaIntegracaoId(Integracao.IdIntegracao.SM).Where(p => !string.IsNullOrEmpty(p.IdCliente));
				if (integracao.Any())
				{
					foreach (Integracao item in integracao)
					{
						List<ProdutoIntegracao> dados = ProdutoIntegracao.RecuperaDados(item.Filial);
						// The whole list for the filial is serialized into one JSON body, so a
						// single status decides every record. On success each record leaves the
						// queue; otherwise each one gets the same response recorded as its error.
						// An empty list still sends a request whose body is [].
						System.Net.Http.HttpResponseMessage retorno = ProdutoIntegracao.Integrar(Newtonsoft.Json.JsonConvert.SerializeObject(dados));
						foreach (ProdutoIntegracao dado in dados)
						{
							if (retorno.IsSuccessStatusCode)
							{
								dado.ExcluirDaFila();
							}
							else
							{
								dado.RegistrarErro(retorno);
							}
						}
					}
				}
				else
				{
					throw new MonitorException(@"{""mensagem"": ""Dados para login na integração com o Site Mercado não configurados.""}",
						MonitorExceptionEnum.Types.Alerta,
						Util.NumeroErroDadosIntegracaoDesconfigurado);
				}
			}
			catch
			{
				throw;
			}
			return true;
		}
	}

}
