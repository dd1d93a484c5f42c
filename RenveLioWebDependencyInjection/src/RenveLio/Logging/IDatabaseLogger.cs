using System;

namespace RenveLio.Logging
{
    /// <summary>
    /// Destino em banco de dados de um Logger&lt;T&gt;: cada integração grava seus erros na sua tabela.
    /// </summary>
    public interface IDatabaseLogger
    {
        void LogError(Exception exception, string mensagem, LogLevel level, string id = "");
    }
}
