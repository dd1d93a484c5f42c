namespace ZenriVan.Interfaces.Mercafacil
{
    public interface ICuponsPendentesExporter : IExporter
    {
    }
}
