/*
 * Exception that carries a MonitorExceptionEnum.Types severity and, optionally, an error code.
 */
using System;

namespace EvneNex
{
    public class MonitorException: Exception
    {
        public MonitorExceptionEnum.Types Type;
        
        public MonitorException(string message) : base(message)
        {

        }

        public MonitorException(string message, MonitorExceptionEnum.Types type) : this(message)
        {
            Type = type;
        }

        /// <summary>
        /// Chains through the other constructors, then stores errorCode in HResult.
        /// </summary>
        public MonitorException(string message, MonitorExceptionEnum.Types type, int errorCode) : this(message, type)
        {
            this.HResult = errorCode;
        }
    }
}
