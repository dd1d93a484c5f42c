/*
 * Implements IDatabaseLogger with a LogError that does nothing, so errors routed here are dropped.
 */
using RenveLio.Logging;
using System;

namespace ZenriVan.DatabaseLoggers
{
    internal class ZenriVanDatabaseLogger : IDatabaseLogger
    {
        public void LogError(Exception exception, string mensagem, LogLevel level, string identificador = "")
        {
        }
    }
}
