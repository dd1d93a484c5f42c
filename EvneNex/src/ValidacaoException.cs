/*
 * Exception carrying a validation message in Mensagem; the text is not passed to the base Message.
 */
using System;
using System.Xml.Serialization;
using EvneNex.DB;
using System.Windows.Forms;

namespace EvneNex
{
    public class ValidacaoException : Exception
    {
        public string Mensagem { get; set; }

        public ValidacaoException(String mensagem)
        {
            Mensagem = mensagem;
        }
    }
}
