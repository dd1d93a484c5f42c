/*
 * One queued file for output: its bytes and file name, a target Impressora string, a log time, and
 * the user as both an int UserLog and a Us_Nome string. DataMember names mirror the property
 * names.
 */
using System;
using System.Runtime.Serialization;

namespace MideZo.Models.Geral
{
    public class MImpressaoRelatorio
    {
        [DataMember(Name = "Id")]
        public long Id { get; set; }
        [DataMember(Name = "DataHoraLog")]
        public DateTime DataHoraLog { get; set; }
        [DataMember(Name = "UserLog")]
        public int UserLog { get; set; }
        [DataMember(Name = "Impressora")]
        public string Impressora { get; set; }
        /// <summary>
        /// Carries the full file bytes inside the record; null until assigned.
        /// </summary>
        [DataMember(Name = "Arquivo")]
        public byte[] Arquivo { get; set; }
        [DataMember(Name = "NomeArquivo")]
        public string NomeArquivo { get; set; }
        [DataMember(Name = "Us_Nome")]
        public string Us_Nome { get; set; }
    }
}
