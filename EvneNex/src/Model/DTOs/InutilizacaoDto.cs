/*
 * Mutable data holder for a numbered range from NumINI to NumFIM, together with Caixa, Loja, an
 * NFCe key and series, a date, a reason and a protocol.
 */
using System;

namespace EvneNex.Model.DTOs
{
    public class InutilizacaoDto
    {
        public InutilizacaoDto() { }

        /// <summary>
        /// Fills every property except MesSalto, which stays null. When protocoloInut is omitted it
        /// defaults to an empty string.
        /// </summary>
        public InutilizacaoDto(int caixa, int loja, string chave, string serie, DateTime data, long numIni, long numFim, string motivoInut, string protocoloInut = "")
        {
            Caixa = caixa;
            Loja = loja;
            ChaveNFCe = chave;
            SerieNFCe = serie;
            Data = data;
            NumINI = numIni;
            NumFIM = numFim;
            MotivoInut = motivoInut;
            ProtocoloInut = protocoloInut;
        }

        public int Caixa { get; set; }

        public int Loja { get; set; }

        public string ChaveNFCe { get; set; }

        public string SerieNFCe { get; set; }

        public DateTime Data { get; set; }

        public long NumINI { get; set; }

        public long NumFIM { get; set; }

        public string MotivoInut { get; set; }

        public string MesSalto { get; set; }

        public string ProtocoloInut { get; set; }
    }
}
