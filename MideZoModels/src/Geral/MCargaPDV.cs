/*
 * One load record for an Emp_Codigo: Controle number, status and type codes, target Caixas_Envio
 * text, and the file's path, name, bytes, hash and size.
 */
namespace MideZo.Models.Geral
{
    public class MCargaPDV
    {
        public long Controle { get; set; }
        public int Emp_Codigo { get; set; }
        public int Status { get; set; }
        public int Tipo_Carga { get; set; }
        public string Caixas_Envio { get; set; }
        public string CaminhoArquivo { get; set; }
        public string Arquivo_Hash { get; set; }
        /// <summary>
        /// A separate flag; the class does not compute it from Arquivo_Hash or Arquivo.
        /// </summary>
        public bool HashValido { get; set; }
        public string Arquivo_Nome { get; set; }
        public byte[] Arquivo { get; set; }
        /// <summary>
        /// Unsigned, so it cannot go negative and tops out at 4,294,967,295; it is not tied to
        /// Arquivo.Length.
        /// </summary>
        public uint Arquivo_Tamanho { get; set; }
    }
}
