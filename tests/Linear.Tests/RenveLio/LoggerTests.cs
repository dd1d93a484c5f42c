using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using RenveLio.Logging;
using Xunit;

namespace Linear.Tests.RenveLioLogging
{
    public class RegistroDatabaseLogger : IDatabaseLogger
    {
        public static readonly List<string> Gravados = new List<string>();
        public void LogError(Exception exception, string mensagem, LogLevel level, string id = "")
        {
            lock (Gravados) Gravados.Add(id + "|" + mensagem + "|" + level);
        }
    }

    public class LoggerTests
    {
        [Fact]
        public void Logger_GravaErroNoArquivoDaPastaConfigurada()
        {
            var pasta = Path.Combine(Path.GetTempPath(), "renvelio-" + Guid.NewGuid().ToString("N"));
            try
            {
                IGalnoNor logger = new Logger(new GalnoNorConfiguration { CaminhoArquivo = pasta });
                logger.LogError(new InvalidOperationException("sem conexao"), "Erro ao concluir venda", "rv-123");

                var texto = File.ReadAllText(Directory.GetFiles(pasta, "*.log").Single());
                Assert.Contains("[ERR] rv-123 - Erro ao concluir venda: sem conexao", texto);
            }
            finally { try { Directory.Delete(pasta, true); } catch (IOException) { } }
        }

        [Fact]
        public void LoggerGenerico_GravaNoCaminhoArquivo_EnoBancoSoQuandoPedido()
        {
            var pasta = Path.Combine(Path.GetTempPath(), "renvelio-" + Guid.NewGuid().ToString("N"));
            Logger<RegistroDatabaseLogger>.CAMINHO_ARQUIVO = pasta;
            try
            {
                Logger<RegistroDatabaseLogger>.LogError(new Exception("x"), "so arquivo", "id-1");
                Logger<RegistroDatabaseLogger>.LogError(new Exception("y"), "arquivo e banco", "id-2", true);

                var texto = File.ReadAllText(Directory.GetFiles(pasta, "Registro*.log").Single());
                Assert.Contains("so arquivo", texto);
                Assert.Contains("arquivo e banco", texto);
                lock (RegistroDatabaseLogger.Gravados)
                {
                    Assert.Contains("id-2|arquivo e banco|Error", RegistroDatabaseLogger.Gravados);
                    Assert.DoesNotContain(RegistroDatabaseLogger.Gravados, g => g.StartsWith("id-1|"));
                }
            }
            finally { try { Directory.Delete(pasta, true); } catch (IOException) { } }
        }
    }
}
