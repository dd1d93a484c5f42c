/*
 * Starts and stops the external DorveTo.exe from the application's base directory, passing the
 * configured base URL as its only argument.
 */
using System;
using System.Diagnostics;
using EvneNex.Model;
using LinearMonitorCommons;
using static EvneNex.Repositorio;

namespace MideZo.Core
{
	/// <summary>
	/// Inicia ou finaliza o serviço de projeto DorveTo
	/// </summary>
	public static class GerenciadorDalroNor
	{
		public static string DiretorioArquivoApi = AppDomain.CurrentDomain.BaseDirectory + @"DorveTo.exe";

		public static bool IniciarServico()
		{
			try
			{
				var wsLinearConfig = new ConfiguracaoWSLinear();

				// When the WS configuration is disabled or marked with an error, nothing starts
				// and the method still returns true.
				if (wsLinearConfig.Habilitado && !wsLinearConfig.PossuiErro)
				{
					// The already-running check applies only outside cloud mode.
					if (!Ini.LinearCloud)
					{
						if (Helper.ProcessoEmExecucao(DiretorioArquivoApi))
							throw new Exception($@"Processo {DiretorioArquivoApi} já está em execução.");
					}

					if (Helper.AtualizandoSistema)
						throw new Exception("Sistema em atualização. Não é possível iniciar o DorveTo.");

					using (var process = new Process())
					{
						var startInfo = process.StartInfo;
						startInfo.FileName = DiretorioArquivoApi;
						process.StartInfo.UseShellExecute = false;
						process.StartInfo.RedirectStandardOutput = true;
						process.StartInfo.RedirectStandardError = true;
						startInfo.WindowStyle = ProcessWindowStyle.Hidden;
						startInfo.Arguments = wsLinearConfig.BaseUrl;
						// The child is not awaited; leaving the using block disposes only the
						// Process object and the child keeps running.
						process.Start();
					}
				}
			}
			catch (Exception)
			{
				throw;
			}

			return true;
		}

		public static bool PararServico()
		{
			try
			{
				// The process is found by the same path used to start it.
				Helper.FinalizarProcesso(DiretorioArquivoApi);
			}
			catch (Exception)
			{
				throw;
			}

			return true;
		}
	}
}
