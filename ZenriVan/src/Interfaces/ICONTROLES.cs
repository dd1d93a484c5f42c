/*
 * Declares mapping a control constant's name to an integer processing-monitor id.
 */
namespace ZenriVan.Interfaces
{
    public interface ICONTROLES
    {
        int IdProcessamentoMonitor(string nomeConstanteControle);
    }
}
