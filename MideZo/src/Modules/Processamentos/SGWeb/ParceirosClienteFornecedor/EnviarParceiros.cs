/*
 * Sends partner records (customers and suppliers) to SGWeb. All the work is delegated to
 * Parceiros.EnviarParceiros, guarded by a lock file and a configuration check.
 */
using System;
using System.IO;
using System.Reflection;

using EvneNex.DB;
using static EvneNex.Repositorio;

using Newtonsoft.Json;

using LinearMonitorCommons;
using LinearMonitorCommons.Model;

using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using MideZo.Model.SGWeb.Cotacao;
using MideZo.Model.SGWeb.ParceirosClienteFornecedor;

namespace MideZo.Modules.Processamentos.SGWeb.ParceirosClienteFornecedor
{
	public sealed class EnviarParceiros : BaseProcessamento
	{
		public override int Id()
		{
			return 94;
		}

		public override string Descricao()
		{
			return "Integração Parceiros - SGWeb (Clientes e Fornecedores)";
		}

		public override GrupoProcessamento Grupo()
		{
			return GrupoProcessamento.SGWeb;
		}

		public override void OnConfigure()
		{
			// Disabled by default. Intervalo and IntervaloErro share the same value, and the first
			// run is set ten minutes after configuration.
			this.Habilitado = false;
			this.Continuo = false;
			this.Periodicidade = Periodicidade.Segundos;
			this.Configuravel = true;
			this.Intervalo = 43200;
			this.IntervaloErro = 43200;
			this.PrevisaoExecucao = DateTime.Now.AddMinutes(10);
		}

		public override void Executar(Processamento processamento)
		{
			try
			{
				using (File.Create(MideZo.Core.Pid.Path(this.GetType().Name.ToLower(), true), 1, FileOptions.DeleteOnClose))
				{
					// The && short-circuits. Without configuration, Processar is not called, no
					// failure is recorded and Atualiza is skipped.
					if (Parceiros.ExisteConfiguracao() && Processar())
						processamento.Atualiza();
				}
			}
			catch (Exception ex)
			{
				// Errors from Processar are logged there and logged again here before being
				// recorded as a failure.
				DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
				processamento.RegistraFalha(ex);
			}
		}

		public override bool Processar()
		{
			try
			{
				Parceiros.EnviarParceiros();
			}
			catch (Exception ex)
			{
				DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
				throw;
			}
			return true;
		}
	}
}
