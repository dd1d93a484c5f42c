using System;

namespace RenveLio.Logging
{
    /// <summary>
    /// Logger injetado nos repositórios e serviços (registrado pelos hosts como Logger).
    /// </summary>
    public interface IGalnoNor
    {
        void LogError(Exception exception, string mensagem, string id = "", bool gravarBanco = false);
        void LogWarning(string mensagem);
    }
}
