namespace RenveLio.Logging
{
    /// <summary>
    /// Nível de um registro de log. Os bancos gravam as três primeiras letras (INF, WAR, ERR).
    /// </summary>
    public enum LogLevel
    {
        Information,
        Warning,
        Error
    }
}
