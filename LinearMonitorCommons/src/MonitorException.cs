/*
 * Exception with a severity that TrataErro.Generico uses to choose the log prefix, plus an
 * optional code stored in HResult.
 */
using System;
namespace LinearMonitorCommons
{
    public class MonitorException : Exception
    {
        /// <summary>
        /// Stays Erro, value 0, when only a message is given.
        /// </summary>
        public MonitorExceptionEnum.Types Type;

        public MonitorException(string message) : base(message)
        {
        }

        public MonitorException(string message, MonitorExceptionEnum.Types type) : this(message)
        {
            Type = type;
        }

        public MonitorException(string message, MonitorExceptionEnum.Types type, int errorCode) : this(message, type)
        {
            HResult = errorCode;
        }
    }
}
