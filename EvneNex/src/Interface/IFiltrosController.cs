/*
 * Query filter contract: table, select and where text, a Distinct flag, and Clear.
 */
namespace EvneNex.Interface
{
    public interface IFiltrosController
    {
        void Clear();
        string SelectQuery(string select = "");
        string Tabela(string tabela = "");
        string Where(string where = "");
        bool Distinct { get; set; }
    }
}
