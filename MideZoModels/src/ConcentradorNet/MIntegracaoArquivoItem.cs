/*
 * One stored file for an integration and a Filial: its name, raw bytes, directory kind, hash,
 * error text, a Status flag and a log timestamp.
 */
using System;

namespace MideZo.Models.ConcentradorNet
{
    public class MIntegracaoArquivoItem
    {
        public long Id { get; set; }
        public int Filial { get; set; }
        public int Id_Integracao_Arquivos { get; set; }
        public string NomeArquivo { get; set; }
        /// <summary>
        /// Holds the whole file content in memory and is null until assigned.
        /// </summary>
        public byte[] Arquivo { get; set; }
        /// <summary>
        /// Reads as Recepcao when never set, because that member has value 0.
        /// </summary>
        public EnumTipoDiretorio TipoDiretorio { get; set; }
        public string HashArquivo { get; set; }
        public string Erro { get; set; }
        public bool Status { get; set; }
        public DateTime DataHoraLog { get; set; }
    }
}
