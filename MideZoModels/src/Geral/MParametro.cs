/*
 * One Pr_Chave to Pr_Valor entry for an Empresa, with an Ativo flag.
 */
namespace MideZo.Models.Geral
{
    public class MParametro
    {
        public string Pr_Chave { get; set; }
        public int Empresa { get; set; }
        /// <summary>
        /// Stored as text, so callers must parse it into numbers or flags.
        /// </summary>
        public string Pr_Valor { get; set; }
        public bool Ativo { get; set; }
    }
}
