/*
 * Runs every hour while WSLinear is enabled. First it sends contingency divergences through
 * MonitorNFCe.TrEnviarContingencia. Then it runs RegStatusRejeitado for every active store in each
 * month from a start month up to the current month. From the 1st to the 9th the range also covers
 * the previous month; from the 10th on, only the current month. A single ProcessamentoDados object
 * is reused and rewritten before each call.
 */
using MideZo.Core.Model;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using DorveTo.Model;
using DorveTo.Model.Processamentos;
using EvneNex;
using EvneNex.Extensions;
using EvneNex.Model;

namespace MideZo.Modules.Processamentos.WSLinear
{
    public sealed class ProcessaNFCePendente : Core.Modules.Processamentos.BaseProcessamento
    {
        public override int Id()
        {
            return 68;
        }

        public override string Descricao()
        {
            return "WSLinear - Processa Nfce em Contingência ou Pendente";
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
            // 3600 seconds, one hour, both between runs and after an error.
            Intervalo = 3600; // igual SLA
            IntervaloErro = 3600;
            PrevisaoExecucao = DateTime.Now;
        }

        public override bool Processar()
        {
            try
            {
                Dictionary<string, object> dadosTX = new Dictionary<string, object>();
                // TrEnviarContingencia receives an empty Filiais value.
                dadosTX.Add("Filiais", "");

                EvneNex.Util.CriarLog($"Iniciando processamento Linear Monitor (${Id()})", "", "", false, false, false, false, TipoLog.LinearProcessamento);

                ConfiguracaoWSLinear wsLinearConfig = new ConfiguracaoWSLinear();
 
                if (wsLinearConfig.Habilitado)
                {
                    // divergências linear para enviar contingência
                    MonitorNFCe.TrEnviarContingencia(dadosTX);

                    ProcessamentoDados dadosProcessamento = new ProcessamentoDados();

                    // Example: on the 5th the start is the first day of the previous month and the
                    // loop covers two months; on the 12th it starts at the first day of the
                    // current month and covers one month.
                    if (DateTime.Today.Day > 9)
                    {
                        dadosProcessamento.datames = DateTimeExtension.PrimeiraDataDoMes(DateTime.Today);
                    }
                    else
                    {
                        // Stepping back one day from the current month's first day lands in the
                        // previous month, and that month's first day becomes the start.
                        dadosProcessamento.datames = DateTimeExtension.PrimeiraDataDoMes(DateTimeExtension.PrimeiraDataDoMes(DateTime.Today).AddDays(-1));
                    }

                    // Both sides are cut to the first day of their month, so the loop ends after
                    // the current month whatever the time of DateTime.Now.
                    for (DateTime data = dadosProcessamento.datames; DateTimeExtension.PrimeiraDataDoMes(data) <= DateTimeExtension.PrimeiraDataDoMes(DateTime.Now); data = data.AddMonths(1))
                    {
                        dadosProcessamento.datames = DateTimeExtension.PrimeiraDataDoMes(data);
                        // Each month has its own file table, named by NomesTabelaService from the
                        // loop date.
                        dadosProcessamento.TabelaWSLinearArqs = EvneNex.Services.NomesTabelaService.TabelaWsArqs(data);

                        // The list of active stores is queried again for every month.
                        List<Empresa> empresas = Empresa.LocalizarPorQuery("select emp_codigo from empresa where emp_ativa = 1");

                        foreach (var emp_codigo in empresas)
                        {
                            // Loja must be set before each Executar call, because the same object
                            // carries the month, the table and the store into every call.
                            dadosProcessamento.Loja = int.Parse(emp_codigo.Emp_Codigo);
       
                            new RegStatusRejeitado(TipoLog.LinearProcessamento).Executar(dadosProcessamento, true);
                        }
                    }
                }
                else
                {
                    throw new LinearMonitorCommons.MonitorException("WSLinear não habilitado.");
                }
            }
            catch (Exception ex)
            {
                throw;
            }

            return true;
        }
    }
}
