/*
 * Pairs a file name with a hash string and error text.
 */
namespace MideZo.Models.ConcentradorNet
{
    public class MArquivo
    {
        public string FileName { get; set; }
        public string Erro { get; set; }
        public string HashArquivo { get; set; }
    }
}
