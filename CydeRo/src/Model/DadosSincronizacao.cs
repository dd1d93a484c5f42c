/*
 * Holds three counters: synchronized, not synchronized and in synchronization.
 */
namespace CydeRo.Model
{
    class DadosSincronizacao
    {
        public long Sincronizados { get; set; }
        public long NaoSincronizados { get; set; }
        public long EmSincronizacao { get; set; }
    }
}
