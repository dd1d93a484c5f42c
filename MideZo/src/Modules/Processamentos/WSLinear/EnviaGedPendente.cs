/*
 * Runs every hour. When WSLinear is enabled, it sends pending XML files to the GED store through
 * MonitorNFCe.TrProcessarGEDPendente; otherwise it fails with MonitorException. The request
 * options travel in a string-keyed dictionary, and this job sets only bExecPendGED.
 */
using MideZo.Core.Model;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Threading;
using DorveTo.Model;
using DorveTo.Model.Processamentos;
using EvneNex;
using EvneNex.Model;

namespace MideZo.Modules.Processamentos.WSLinear
{
    public sealed class EnviaGedPendente : Core.Modules.Processamentos.BaseProcessamento
    {
        public override int Id()
        {
            return 66;
        }

        public override string Descricao()
        {
            return "WSLinear - Envia Xmls pendentes para o Guardador de XML (GED)";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.WsLinear;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = true;
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = false;
            // 3600 seconds: one hour between runs, and the same wait after an error.
            Intervalo = 3600;
            IntervaloErro = 3600;
            PrevisaoExecucao = DateTime.Now;
        }

        /// <summary>
        /// Always returns true, so this job does not depend on the base class's answer.
        /// </summary>
        public override bool Liberado()
        {
            return true;
        }

        public override bool Processar()
        {
            try
            {

                EvneNex.Util.CriarLog($"Iniciando processamento Linear Monitor (${Id()})", "", "", false, false, false, false, TipoLog.LinearProcessamento);
                Dictionary<string, object> dadosTX = new Dictionary<string, object>();
                // This is the only key set, so the GED call receives only this flag, set to true.
                dadosTX.Add("bExecPendGED", true);

                ConfiguracaoWSLinear wsLinearConfig = new ConfiguracaoWSLinear();

                if (wsLinearConfig.Habilitado)
                {
                    MonitorNFCe.TrProcessarGEDPendente(dadosTX);
                }
                else
                {
                    throw new LinearMonitorCommons.MonitorException("WSLinear não habilitado.");
                }

                // True only when the GED call finished without throwing; the catch below passes
                // any exception on unchanged.
                return true; 
            }
            catch (Exception ex)
            {
                throw;
            }
        }


        private DateTime DataHoraAleatoria()
        {
           
            DateTime retorno;
            try
            {
               
                var hoje = DateTime.Now;
                var hojeInicio = new DateTime(hoje.Year, hoje.Month, hoje.Day, 20, 0, 0);
                var amanhãInicio = hoje.Date.AddDays(1).AddHours(4);
                var intervalo = amanhãInicio - hojeInicio;
                var random = new Random();
                var intervaloAleatorio = new TimeSpan(0, random.Next(0, (int)intervalo.TotalMinutes), random.Next(0, 60));
                retorno = hojeInicio + intervaloAleatorio;
                
            }
            catch (Exception ex)
            {
                throw;
            }

            return retorno;
        }
    }
}
