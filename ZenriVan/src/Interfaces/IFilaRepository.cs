/*
 * Declares a generic queue store for reference-type items. CriarFila and RecuperaFila produce a
 * queue name from a TipoFila, a TipoIntegracao and a prefix, and all other members except
 * LimiteTentativasEnvio take that name.
 */
using ZenriVan.Enums;
using System;

namespace ZenriVan.Interfaces
{
    public interface IFilaRepository<T> where T : class
    {
        bool ApagarFila(string nomeFila);
        /// <summary>
        /// Retry counts here and in QuantidadeTentativas are keyed by cupom, caixa and date, not by
        /// a T item.
        /// </summary>
        bool AumentarTentativas(string nomeFila, int cupom, int caixa, DateTime data);
        bool ContemItem(string nomeFila, T dados);
        string CriarFila(TipoFila tipoFila, TipoIntegracao integracao, string prefixo);
        int InserirItemFila(string nomeFila, T dados);
        int InserirItemFila(string nomeFila, T dados, string jsonEnvio, string jsonResposta);
        int LimiteTentativasEnvio();
        int QuantidadeTentativas(string nomeFila, int cupom, int caixa, DateTime data);
        string RecuperaFila(TipoFila tipo, TipoIntegracao integracao, string prefixo);
        void RemoverItemFila(string nomeFila, T dados);
    }
}
