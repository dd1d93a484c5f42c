/*
 * Log record holding an Id, a timestamp, a file path, a Filial number and two strings, Erro and
 * FuncaoErro.
 */
using System;

namespace MideZo.Models.Comercial
{
    public class MImportacaoCCB
    {
        public long Id { get; set; }
        public DateTime DataHoraLog { get; set; }
        public string LocalArquivo { get; set; }
        public int Filial { get; set; }
        public string Erro { get; set; }
        public string FuncaoErro { get; set; }
    }
}
