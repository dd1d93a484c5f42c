/*
 * Carries one database's connection settings (server, name, credentials and port), all kept as
 * strings.
 */
namespace EvneNex.Data
{
    public class DBInfo
    {
        public string Server { get; set; }

        public string Nome { get; set; }

        public string Username { get; set; }

        public string Password { get; set; }

        public string Porta { get; set; }
    }
}
