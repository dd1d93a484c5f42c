using System;
using System.IO;
using System.Linq;
using GalnoNor.Configuration;
using GalnoNor.Models;
using GalnoNor.Services;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Linear.Tests.GalnoNorLog
{
    public class StructuredLoggerTests
    {
        [Fact]
        public void LogEstruturado_GravaEntradaNaPastaConfigurada_ComOsCamposDoChamador()
        {
            var pasta = Path.Combine(Path.GetTempPath(), "galnonor-" + Guid.NewGuid().ToString("N"));
            StructuredLogger.Flush();
            StructuredLoggerConfiguration.LogBasePath = pasta;
            StructuredLoggerConfiguration.SeqServerUrl = null;
            try
            {
                // Como o middleware do DorveTo chama
                StructuredLogger.LogEstruturado(
                    nivel: LogLevel.Error,
                    modulo: StructuredLogger.Modulo.Outros,
                    mensagem: "Request falhou: GET /api/teste",
                    cdEmpresa: 7,
                    correlationId: "corr-015",
                    tipoOperacao: "GET",
                    servico: "Teste",
                    operacao: "GET",
                    duracaoMs: 42,
                    exception: new InvalidOperationException("falha"),
                    contexto: new { path = "/api/teste" });
                StructuredLogger.Flush();

                var arquivo = Directory.GetFiles(Path.Combine(pasta, "Logs", "structured"), "*.jsonl", SearchOption.AllDirectories).Single();
                var linha = File.ReadAllLines(arquivo).Select(JObject.Parse).Single(j => (string)j["correlationId"] == "corr-015");
                Assert.Equal("ERROR", (string)linha["level"]);
                Assert.Equal("Request falhou: GET /api/teste", (string)linha["message"]);
                Assert.Equal(7, (int)linha["loja"]);
                Assert.Equal(42, (int)linha["durationMs"]);
                Assert.Equal("Outros", (string)linha["modulo"]);
                Assert.Equal("InvalidOperationException", (string)linha["exception"]);
                Assert.Equal("/api/teste", (string)linha["metadata"]["path"]);
            }
            finally
            {
                StructuredLogger.Flush();
                StructuredLoggerConfiguration.LogBasePath = null;
                try { Directory.Delete(pasta, true); } catch (IOException) { }
            }
        }
    }
}
