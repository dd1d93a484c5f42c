using LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao;
using EvneNex.Model.DTOs;

namespace CydeRo.Interfaces
{
    public interface IWSProcessosService
    {
        /// <summary>
        /// Voids the unused tax-invoice number range described by dadosInutilizacao.
        /// </summary>
        TopWsResponseDto<retInutNFe> InutilizarFaixaXML(InutilizacaoDto dadosInutilizacao);
    }
}
