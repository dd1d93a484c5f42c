/*
 * Holds process-wide static monitoring state and builds a MonitoramentoWSLinear snapshot from it,
 * adding the API version and the database name and server from the INI repository.
 * DataHoraAtivacao is set by Publicador.PrepararEstrutura. Until then it keeps DateTime.MinValue,
 * so the hours in execution come out very large.
 */
using System;
using DorveTo.Controllers.LinearMonitor;
using DorveTo.Model;
using EvneNex;

namespace DorveTo
{
    public static class Monitoramento
    {
        public static DateTime DataHoraAtivacao;
        public static DateTime? DataHoraUltimaNfceProcessada;

        public static double HorasEmExecucao;

        public static MonitoramentoWSLinear RecuperarDados()
        {
            try
            {
                var _monitoramento = new MonitoramentoWSLinear
                {
                    VersaoApp = clsGeral.RecuperaVersaoAPI(),
                    DataHoraUltimaNfceProcessada = DataHoraUltimaNfceProcessada ?? null,
                };

                _monitoramento.HorasEmExecucao = TempoEmExecucao();

                _monitoramento.NomeBanco = Repositorio.Ini.NomeBanco;
                _monitoramento.Provider = Repositorio.Ini.Servidor;

                return _monitoramento;
            }
            catch (Exception ex)
            {
                // The error is logged with its stack trace and then rethrown, so callers still see
                // the failure.
                Util.CriarLog("Erro ao Recuperar Dados: " + ex.Message + " / Linha: " + ex.StackTrace, "Monitoramento", "RecuperarDados", false, true);
                throw;
            }
        }

        private static double TempoEmExecucao()
        {
            try
            {
                var momentoAtual = DateTime.Now;

                // Example: activated at 08:00 and queried at 10:30 gives a TimeSpan of 2:30, which
                // is 2.5 hours.
                var tempoEmExecucao = momentoAtual.Subtract(DataHoraAtivacao);

                return tempoEmExecucao.TotalHours;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / Linha: " + ex.StackTrace, "Monitoramento", "RecuperarDados", false, true);
                throw;
            }
        }
    }
}
