/*
 * Counts of synchronized, unsynchronized and in-progress items, grouped into one object by
 * GEDServices.
 */
namespace ConsomeWS.Model
{
    class DadosSincronizacao
    {
        public long Sincronizados { get; set; }
        public long NaoSincronizados { get; set; }
        public long EmSincronizacao { get; set; }
        public DadosSincronizacao()
        {

        }
    }
}
