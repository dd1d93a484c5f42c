/*
 * Keeps a username and password, read from the current row of a data reader.
 */
using System.Data;
using ZenriVan.Interfaces;

namespace ZenriVan.Models
{
    public class IntegracaoUsernamePasswordCredentials : IIntegracaoCredentials
    {
        public string Username { get; set; }

        public string Password { get; set; }

        public void Preencher(IDataReader reader)
        {
            Username = reader["username"].ToString();
            // The password comes from the pwd column.
            Password = reader["pwd"].ToString(); 
        }
    }
}
