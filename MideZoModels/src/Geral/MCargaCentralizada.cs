/*
 * Links an Id_Monitor_Parametro and a Codigo to two path strings, Caminho_Rx and Caminho_Tx.
 */
namespace MideZo.Models.Geral
{
    public class MCargaCentralizada
    {
        public int Id_Monitor_Parametro { get; set; }
        public int Codigo { get; set; }
        public string Caminho_Rx { get; set; }
        public string Caminho_Tx { get; set; }
    }
}
