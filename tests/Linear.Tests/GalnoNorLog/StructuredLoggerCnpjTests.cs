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
    public class StructuredLoggerCnpjTests
    {
        [Fact]
        public void LogEstruturado_ComPastaConfigurada_GravaOCnpjInformado()
        {
            var pasta = Path.Combine(Path.GetTempPath(), "galnonor-" + Guid.NewGuid().ToString("N"));
            StructuredLogger.Flush();
            StructuredLoggerConfiguration.LogBasePath = pasta;
            StructuredLoggerConfiguration.SeqServerUrl = null;
            StructuredLogger.SetCnpj("12345678000199");
            try
            {
                StructuredLogger.LogEstruturado(LogLevel.Information, StructuredLogger.Modulo.Sistema, "Empresa carregada", correlationId: "corr-cnpj");
                StructuredLogger.Flush();

                var arquivo = Directory.GetFiles(Path.Combine(pasta, "Logs", "structured"), "*.jsonl", SearchOption.AllDirectories).Single();
                var linha = File.ReadAllLines(arquivo).Select(JObject.Parse).Single(j => (string)j["correlationId"] == "corr-cnpj");
                Assert.Equal("12345678000199", (string)linha["cnpj"]);
            }
            finally
            {
                StructuredLogger.Flush();
                StructuredLogger.SetCnpj(null);
                StructuredLoggerConfiguration.LogBasePath = null;
                try { Directory.Delete(pasta, true); } catch (IOException) { }
            }
        }
    }
}
