/*
 * Distinguishes a normal query from one over pending items, and is internal to the assembly.
 */
namespace ZenriVan.Repositories
{
    internal enum TipoConsulta
    {
        Normal,
        Pendentes
    }
}
