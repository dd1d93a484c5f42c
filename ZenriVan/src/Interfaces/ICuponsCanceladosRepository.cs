/*
 * Declares creating the cancellation triggers for a given set of TipoIntegracao values.
 */
using ZenriVan.Enums;
using System.Collections.Generic;

namespace ZenriVan.Interfaces
{
    public interface ICuponsCanceladosRepository
    {
        void CriarTriggerCancelamentosIntegracao(IEnumerable<TipoIntegracao> integracoesPresentes);
    }
}
