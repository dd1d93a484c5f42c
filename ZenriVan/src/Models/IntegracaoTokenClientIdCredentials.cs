/*
 * Keeps a client id and token, read from the current row of a data reader.
 */
using System.Data;
using ZenriVan.Interfaces;

namespace ZenriVan.Models
{
    public class IntegracaoTokenClientIdCredentials : IIntegracaoCredentials
    {
        public string ClientId { get; set; }

        public string Token { get; set; }

        public void Preencher(IDataReader reader)
        {
            // A DBNull column gives an empty string here.
            ClientId = reader["client_id"].ToString();
            Token = reader["token"].ToString();
        }
    }
}
