namespace ZenriVan.Interfaces.Mercafacil
{
    public interface IOperadorExporter : IExporter
    {
    }
}
