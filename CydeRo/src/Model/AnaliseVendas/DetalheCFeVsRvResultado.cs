/*
 * Holds one result row and has no behavior: five int fields named Diverg… or Ent…, a non-null Data
 * and Caixa, and nullable identifiers and decimal amounts that stay null unless a value is
 * assigned.
 */
using System;

namespace CydeRo.Model.AnaliseVendas
{
    public class DetalheCFeVsRvResultado
    {

        public int DivergCfeFaltante { get; set; }

        public int DivergRejeicao { get; set; }

        public int DivergPis { get; set; }

        public int DivergTrib { get; set; }

        public int EntDevolucao { get; set; }

        public int? CodSit { get; set; }

        public DateTime Data { get; set; }

        public int Caixa { get; set; }

        public decimal? TotalRej { get; set; }

        public int? NrRv { get; set; }

        public int? NumCFe { get; set; }

        public int? Serie { get; set; }

        public decimal? VlrPis { get; set; }

        public decimal? VlrTrib { get; set; }

        public decimal? Valor { get; set; }
    }
}
