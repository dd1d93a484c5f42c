/*
 * Runs a two-phase health check around an automatic update. When no start time is stored and the
 * database version differs from the application's, it stores a start time, posts the update step
 * as started and then runs the update processing. On the next run, with that start time present,
 * it posts the update step as finished and runs each processing flagged for health checks. It then
 * posts their results in one request, clears the start time and updates the stored application
 * version. Every post goes through EnviarParaIoty, which wraps the checks in one JSON body.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using MideZo.Core.Model;
using MideZo.Core.Model.Health;
using MideZo.Core.Modules.Processamentos;
using MideZo.Core.Modules.Tarefas;
using LinearMonitorCommons;
using Newtonsoft.Json;

namespace MideZo.Core.Health
{
	internal class HealthCheck
	{
		private MonitorConfig monitorConfig;

		public HealthCheck(MonitorConfig monitorConfig)
		{
			this.monitorConfig = monitorConfig;
		}

		public void Run()
		{
			// A stored start time means an earlier run began an update, so this run finishes that
			// phase instead of comparing versions again.
			if (monitorConfig.HealthCheckStartedAt.HasValue)
			{
				FinalizarVerificacaoAtualizacaoAutomatica();
				VerificarProcessamentos();
				// Clearing the start time sends the next run back to the version comparison
				// branch.
				monitorConfig.AtualizarDataInicioHealthCheck(null);
                monitorConfig.AtualizarVersaoApp();
            }
            else
            {
                if (monitorConfig.VersaoBancoDiferenteDaAplicacao())
                    VerificarAtualizacaoAutomatica();
            }
				
		}

		private void VerificarProcessamentos()
		{
			var processamentos = RecuperaListaDeProcessamentos();
			var infos = new List<HealthCheckInfo>();

			foreach (var processamento in processamentos)
			{
				var info = new HealthCheckInfo
				{
					Description = processamento.Descricao(),
					StartedAt = DateTime.Now
				};

				// Processar runs synchronously and its return value becomes Success; an exception
				// from any processing leaves the loop, so no results are posted for that run.
				info.Success = processamento.Processar();
				info.FinishedAt = DateTime.Now;

				infos.Add(info);
			}

			EnviarParaIoty(infos.ToArray());
		}

		private void FinalizarVerificacaoAtualizacaoAutomatica()
		{
            var processamentoAtualizacao = RecuperaProcessamentoAtualizacao();

            var info = new HealthCheckInfo
			{
				Description = processamentoAtualizacao?.Descricao(),
				Success = true,
				FinishedAt = DateTime.Now
			};

			EnviarParaIoty(info);
		}

        private void VerificarAtualizacaoAutomatica()
        {
            var processamentoAtualizacao = RecuperaProcessamentoAtualizacao();
            var info = new HealthCheckInfo
            {
                Description = processamentoAtualizacao?.Descricao(),
                StartedAt = DateTime.Now
            };

            // The start time is stored before posting and before the update runs, so the next Run
            // takes the finishing branch even if Processar does not return normally.
            this.monitorConfig.AtualizarDataInicioHealthCheck(info.StartedAt);
            EnviarParaIoty(info);

            // With no update processing registered, the start time is still stored and posted, and
            // only the processing step is skipped.
            if (processamentoAtualizacao == null) return;

            processamentoAtualizacao.Processar();
        }

		private void EnviarParaIoty(HealthCheckInfo info) => EnviarParaIoty(new HealthCheckInfo[] { info });

		private void EnviarParaIoty(HealthCheckInfo[] infos)
		{
			var body = CriarCorpo(infos);
			var bodyJSON = JsonConvert.SerializeObject(body);

			HttpRequest.Post(ApiURL.GetHealthCheckUri(), bodyJSON);
		}

		/// <summary>
		/// The body has the shape
		/// {"data":{"products_id":n,"current_version":v,"machine_checks":[...]}}, with one array
		/// entry per check.
		/// </summary>
		private object CriarCorpo(HealthCheckInfo[] infos) => new
		{
			data = new
			{
				products_id = (int)Aplicativos.LinearMonitor,
				current_version = VersaoApp.RecuperaVersaoCorrente(),
				machine_checks = infos
			}
		};

        private BaseProcessamento RecuperaProcessamentoAtualizacao()
        {
            // Returns the first processing whose Id matches the update download entry, or null if
            // none matches.
            return FabricaProcessamento.ListarProcessamentos().Where(processamento => processamento.Id() == (int)Model.Processamento.Lista.DownloadAtualizacaoLMonitor).FirstOrDefault();
        }

		private List<BaseProcessamento> RecuperaListaDeProcessamentos()
		{
			// Keeps only processings whose HealthCheck() returns true, such as the internal
			// monitoring and licence renewal processings.
			return FabricaProcessamento.ListarProcessamentos().Where(processamento => processamento.HealthCheck()).ToList();
		}

	}
}
