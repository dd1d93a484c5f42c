/*
 * Turns a Web API model state into a list of invalid fields, with one CampoInvalido for each entry
 * that has at least one error.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Http.ModelBinding;

namespace DorveTo.Model.Responses
{
    public class CamposInvalidosExceptionResponse
    {
        public List<CampoInvalido> Campos = new List<CampoInvalido>();


        public CamposInvalidosExceptionResponse(ModelStateDictionary modelState)
        {
            foreach (var item in modelState)
            {
                if (item.Value.Errors.Count > 0)
                {
                    List<string> messages = new List<string>();
                    foreach (var error in item.Value.Errors)
                    {
                        messages.Add(error.ErrorMessage);
                    }

                    // Only the text after the last dot of the key is kept, so a key such as
                    // `pedido.Itens.Quant` is reported as `Quant`, and different paths with the
                    // same ending give entries with the same name.
                    var campo = new CampoInvalido() { Nome = item.Key.Split('.').Last(), Messages = messages };
                    Campos.Add(campo);

                }
            }
        }
    }
}
