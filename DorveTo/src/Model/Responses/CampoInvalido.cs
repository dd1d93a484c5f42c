/*
 * Names one invalid field and its error messages; internal setters mean only this assembly fills
 * them.
 */
using System;
using System.Collections.Generic;
using System.Web;

namespace DorveTo.Model.Responses
{
    public class CampoInvalido
    {
        public String Nome { get; internal set; }

        public List<String> Messages { get; internal set; }
    }
}
