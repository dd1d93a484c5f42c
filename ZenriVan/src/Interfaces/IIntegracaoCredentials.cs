/*
 * Declares filling integration credentials from a data reader row.
 */
using System.Data;

namespace ZenriVan.Interfaces
{
    public interface IIntegracaoCredentials
    {
        void Preencher(IDataReader reader);
    }
}
