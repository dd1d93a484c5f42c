/*
 * Declares queuing the valid coupons for an integration; invalid ones come back through an out
 * dictionary, each with a string.
 */
using System.Collections.Generic;
using ZenriVan.Enums;
using ZenriVan.Models;

namespace ZenriVan.Interfaces
{
    public interface IFilaValidaCupomService
    {
        int InserirItensValidosFilaPendentes(List<BaseCupom> dados, TipoIntegracao integracao, bool validaJaEnviado,
            out Dictionary<BaseCupom, string> invalidos);
    }
}
