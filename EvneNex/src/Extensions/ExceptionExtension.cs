/*
 * Joins the messages of an exception and each of its inner exceptions, outermost first, each
 * followed by " | "; a null exception gives an empty string.
 */
using System;

namespace EvneNex.Extensions
{
    public static class ExceptionExtension
    {
        public static string MensagemCompleta(this Exception ex)
        {
            string msg = "";

            while (ex != null)
            {
                msg += ex.Message + " | ";
                ex = ex.InnerException;
            }

            return msg;
        }
    }
}
