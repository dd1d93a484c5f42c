/*
 * Fetches per-customer salesperson counts for this installation from the Demander HTTP API and
 * stores them as licence records. Id, Descricao and Grupo identify the job to the scheduler, and
 * OnConfigure sets its schedule. Processar does the work in one chain: it builds the URL, sends a
 * GET, deserializes the JSON into a list of LicencaDemander and passes that list to
 * LicencaDemander.Gravar.
 */
using System;
using Newtonsoft.Json;
using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using LinearMonitorCommons.Model;
using Helper = LinearMonitorCommons.Helper;
using MideZo.Modules.Tarefas;
using MideZo.Model.Demander;
using System.Collections.Generic;

namespace MideZo.Modules.Processamentos.Demander
{
    /// <summary>
    /// Classe processamento Atualiza Vendedores
    /// </summary>
    public sealed class AtualizaVendedores : BaseProcessamento
    {
        /// <summary>
        /// Recupera o número identificador do processamento
        /// </summary>
        /// <returns></returns>
        public override int Id()
        {
            return 78;
        }

        /// <summary>
        /// Recupera a descrição do processamento
        /// </summary>
        /// <returns></returns>
        public override string Descricao()
        {
            return "Demander - Atualiza Vendedores força de vendas";
        }

        /// <summary>
        /// Recupera o grupo de processamento correspondente
        /// </summary>
        /// <returns></returns>
        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Demander;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();

            Habilitado = true;
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = true;
            // 12 * 60 = 720 is used both as the normal interval and as the interval after an
            // error.
            Intervalo = 12 * 60;
            IntervaloErro = 12 * 60;
            // The first forecast run is built from tomorrow's date with the time arguments 1, 0,
            // 0, so nothing runs at start-up.
            PrevisaoExecucao = Helper.SetTime(DateTime.Now.AddDays(1), 1, 0, 0);
        }

        /// <summary>
        /// Processamento
        /// </summary>
        /// <returns></returns>
        public override bool Processar()
        {
            try
            {
                // The host comes from the DEMANDER_HOST environment variable, with a fixed default
                // when it is unset, and the path ends with the company CNPJ read from the
                // database. Any HTTP, JSON or save failure propagates to the caller.
                LicencaDemander.Gravar(JsonConvert.DeserializeObject<List<LicencaDemander>>(HttpRequest.Get($"http://{System.Environment.GetEnvironmentVariable("DEMANDER_HOST") ?? "vendas.example"}/api/v1/customer_salesman_count/{LinearMonitorCommons.DB.DBHelper.RecuperaCnpj()}")));
               
                return true;
            }
            catch
            {
                throw;
            }
        }
    }
}
