/*
 * Posts the versions of four applications as one JSON array to a URL built from this customer's
 * CNPJ. Nothing is sent when posting is disabled in the monitor configuration or the machine name
 * contains "desenv". Any exception is passed to TrataErro instead of reaching the caller.
 */
using System;
using System.Collections.Generic;
using MideZo.Core.Model;
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using Newtonsoft.Json;
using MideZo.Core.Modules.Tarefas;

namespace MideZo.Core.Modules.Health
{
	public static class AtualizarVersaoSolucoes
	{
        private static bool PodeEnviar()
        {
            var config = new MonitorConfig(-1);
            // The machine name is lowercased first, so a name such as "DESENV01" also blocks
            // sending.
            return config.PermitePostaResposta() &&
                   LinearMonitorCommons.Helper.NomeMaquina().ToLower().IndexOf("desenv", StringComparison.Ordinal) == -1;
        }

		public static void Enviar()
		{
			try
			{
                if (!PodeEnviar()) return;
				List<AplicativoVersao> lstAplicativos = new List<AplicativoVersao>(4)
				{
                    AplicativoVersao.RecuperaLinearMonitor(),
					AplicativoVersao.RecuperaMySql(),
					AplicativoVersao.RecuperaWSLinear(),
					AplicativoVersao.RecuperaDorvaTro()
				};
				
				// The list order fixes the array order: LinearMonitor, MySql, WSLinear, then
				// DorvaTro.
				var stringAplicativos = JsonConvert.SerializeObject(lstAplicativos);
                var url = ApiURL.GetCustomerVersionMonitoringUri(DBHelper.RecuperaCnpj());

				HttpRequest.Post(url, stringAplicativos);
			}
			catch (Exception ex)
			{
				TrataErro.Excecao(ex);
			}
		}
	}
}
