/*
 * Names queues per month by putting the two-digit month and two-digit year of the constructor's
 * date, with no separator, right after the integration name. Each month therefore gets its own
 * table, while creation, insertion and lookup are inherited unchanged.
 */
using ZenriVan.Enums;
using System;
using EvneNex.DB;

namespace ZenriVan.Repositories
{
    public class FilaDinamicaRepository<T> : FilaRepository<T> where T : class
    {
        public FilaDinamicaRepository(DateTime data)
        {
            DataFila = data;
        }

        public DateTime DataFila { get; }

        protected override string NomeFila(TipoFila tipoFila, TipoIntegracao integracao, string prefixo)
        {
            return $"{integracao.ToNomeIntegracao().ToLower()}{DataFila.ToString("MMyy")}_{prefixo.ToLower()}_{tipoFila}";
        }
    }
}
