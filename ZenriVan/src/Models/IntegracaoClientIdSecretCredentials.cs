/*
 * Keeps a client id and secret, read from the current row of a data reader.
 */
using System.Data;
using ZenriVan.Interfaces;

namespace ZenriVan.Models
{
    public class IntegracaoClientIdSecretCredentials : IIntegracaoCredentials
    {
        public string CliendId { get; set; }

        public string ClientSecret { get; set; }

        public void Preencher(IDataReader reader)
        {
            // A DBNull column gives an empty string here.
            CliendId = reader["client_id"].ToString();
            ClientSecret = reader["client_secret"].ToString();
        }
    }
}
