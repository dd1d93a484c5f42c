/*
 * One integration entry: an Id, a description, an Ativo flag and an extension.
 */
namespace MideZo.Models.ConcentradorNet
{
    public class MIntegracaoArquivo
    {
        public int Id { get; set; }
        public string Descricao { get; set; }
        public bool Ativo { get; set; }
        public string Extensao { get; set; }
    }
}
