namespace ZenriVan.Interfaces.Mercafacil
{
    public interface IProdutoExporter : IExporter
    {
    }
}
