using System;

namespace CalmeNo.Exceptions
{
    /// <summary>
    /// Base for errors caused by configuration or data rather than by code.
    /// </summary>
    public class BusinessException : Exception
    {
        public BusinessException()
        {
        }

        public BusinessException(string message) : base(message)
        {
        }
    }
}
