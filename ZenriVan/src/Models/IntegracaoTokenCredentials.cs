/*
 * Keeps one token, read from the token column of the current data reader row.
 */
using System.Data;
using ZenriVan.Interfaces;

namespace ZenriVan.Models
{
    public class IntegracaoTokenCredentials : IIntegracaoCredentials
    {
        public string Token { get; set; }

        public void Preencher(IDataReader reader)
        {
            Token = reader["token"].ToString();
        }
    }
}
