/*
 * Error payload with a message and an optional stack trace. The exception constructor fills
 * Message through MensagemCompleta and copies the stack trace; the string constructor leaves
 * StackTrace null.
 */
using System;
using System.Web;
using EvneNex.Extensions;

namespace DorveTo.Model.Responses
{
    public class BusinessExceptionResponse
    {
        public BusinessExceptionResponse(String message)
        {
            Message = message;
        }

        public BusinessExceptionResponse(Exception ex)
        {
            Message = ex.MensagemCompleta();
            StackTrace = ex.StackTrace;
        }

        public String StackTrace
        {
            get; set;
        }

        public String Message
        {
            get; set;
        }
    }
}
