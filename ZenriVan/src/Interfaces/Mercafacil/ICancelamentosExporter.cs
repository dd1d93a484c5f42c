namespace ZenriVan.Interfaces.Mercafacil
{
    public interface ICancelamentosExporter : IExporter
    {
    }
}
