/*
 * Property bag for one manual record: a date, branch, register and series numbers, a start and end
 * number, and text fields for month, protocol and XML.
 */
using System;

namespace TaltaBex.Models
{
    public class InutilizacaoManual
    {
        public DateTime Data { get; set; }
        public int Filial { get; set; }
        public int Caixa { get; set; }
        public int Serie { get; set; }
        public int NumIni { get; set; }
        public int NumFin { get; set; }
        public string MesSalto { get; set; }
        public string Protocolo { get; set; }
        public string Xml { get; set; }
    }
}
