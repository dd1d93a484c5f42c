/*
 * Answers a health-check GET by calling Monitoramento.RecuperarDados and returning its result
 * unchanged as the response body, with structured logging around the call. A new GUID becomes the
 * correlation id for the request. It is passed to StructuredLogger.SetCorrelationId and to every
 * log entry, so the start, success and failure entries can be matched. A stopwatch measures the
 * elapsed milliseconds that the success or failure entry records, and a failure is logged and then
 * rethrown.
 */
using System;
using System.Diagnostics;
using System.Web.Http;
using GalnoNor.Helpers;
using GalnoNor.Models;
using GalnoNor.Services;

namespace DorveTo.Controllers.LinearMonitor
{
    public class PingController : ApiController
    {
        public MonitoramentoWSLinear Get()
        {
            Guid triggerTempCorr = Guid.NewGuid();
            string correlationId = triggerTempCorr.ToString();
            // Started before the first log entry and the data retrieval, so the logged time covers
            // the whole ping and not only RecuperarDados.
            Stopwatch pingStopwatch = Stopwatch.StartNew();

            try
            {
                StructuredLogger.SetCorrelationId(correlationId);
                StructuredLogger.LogEstruturado(
                    LogLevel.Info,
                    StructuredLogger.Modulo.Controller,
                    $"Health check ping iniciado",
                    correlationId: correlationId,
                    metodo: "Get",
                    sistema: "PingController",
                    metadados: new { endpoint = "health_check" });

                var retorno = Monitoramento.RecuperarDados();

                pingStopwatch.Stop();

                // The metadata copies uptime, database name, provider and app version from the
                // returned object, so the log shows the same values the caller receives.
                StructuredLogger.LogEstruturado(
                    LogLevel.Info,
                    StructuredLogger.Modulo.Controller,
                    $"Health check completo com sucesso",
                    correlationId: correlationId,
                    metodo: "Get",
                    sistema: "PingController",
                    tempoExecucaoMs: (int)pingStopwatch.ElapsedMilliseconds,
                    metadados: new { status = "healthy", horasEmExecucao = retorno.HorasEmExecucao, dbName = retorno.NomeBanco, dbProvider = retorno.Provider, appVersion = retorno.VersaoApp });

                return retorno;
            }
            catch (Exception ex)
            {
                pingStopwatch.Stop();
                StructuredLogger.LogEstruturado(
                    LogLevel.Error,
                    StructuredLogger.Modulo.Controller,
                    $"Health check falhou: {ex.Message}",
                    correlationId: correlationId,
                    metodo: "Get",
                    sistema: "PingController",
                    tempoExecucaoMs: (int)pingStopwatch.ElapsedMilliseconds,
                    excecao: ex,
                    metadados: new { erro = ex.GetType().Name, stacktrace = ex.StackTrace });
                // A bare throw rethrows the same exception with its stack trace intact, so the
                // framework still builds the error response after the failure has been logged.
                throw;
            }
        }
    }

    /// <summary>
    /// Shape of the health-check response body; the controller reads four of these properties for
    /// its success log entry.
    /// </summary>
    public class MonitoramentoWSLinear
    {
        public string VersaoApp { get; set; }
        public object DataHoraUltimaNfceProcessada { get; set; }
        public double HorasEmExecucao { get; set; }
        public string NomeBanco { get; set; }
        public string Provider { get; set; }
    }
}
