/*
 * Links an integration, through Id_Integracao_Arquivos, and a Filial to a directory path, its
 * EnumTipoDiretorio kind and an extension.
 */
namespace MideZo.Models.ConcentradorNet
{
    public class MIntegracaoArquivoDiretorio
    {
        public int Id_Integracao_Arquivos { get; set; }
        public int Filial { get; set; }
        public string Diretorio { get; set; }
        /// <summary>
        /// An unset value reads as Recepcao (0), not Null (-1).
        /// </summary>
        public EnumTipoDiretorio TipoDiretorio { get; set; }
        public string Extensao { get; set; }
    }
}
