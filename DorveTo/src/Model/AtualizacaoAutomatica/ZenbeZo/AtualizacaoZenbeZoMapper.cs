/*
 * Copies update-version model entities into DTOs field by field, either one item or a whole list.
 * ArquivoAtualizacao, tamanhoArquivo and Versao are the fields copied, and a null input gives null
 * instead of an empty result.
 */
using System.Collections.Generic;
using System.Web;
using DorveTo.DTO.AtualizacaoAutomatica.ZenbeZo;
using DorveTo.Entities.AtualizacaoAutomatica.ZenbeZo;


namespace DorveTo.Model.AtualizacaoAutomatica.ZenbeZo
{
    public class AtualizacaoZenbeZoMapper
    {
        public List<ZenbeZoVersaoDto> ConverterListaModelParaDto(List<ZenbeZoVersao> _listaPdvModel)
        {
            if (_listaPdvModel == null)
                return null;

            // The new list keeps the order of the input, and an empty input list gives an empty
            // list rather than null.
            List<ZenbeZoVersaoDto> ListaPdvDto = new List<ZenbeZoVersaoDto>();

            foreach (ZenbeZoVersao pdv in _listaPdvModel)
            {
                ZenbeZoVersaoDto pdvDto = new ZenbeZoVersaoDto();

                pdvDto.ArquivoAtualizacao = pdv.ArquivoAtualizacao;
                pdvDto.tamanhoArquivo = pdv.tamanhoArquivo;
                pdvDto.Versao = pdv.Versao;

                ListaPdvDto.Add(pdvDto);
            }

            return ListaPdvDto;
        }

        public ZenbeZoVersaoDto ConverterModelParaDto(ZenbeZoVersao _pdvModel)
        {
            if (_pdvModel == null)
                return null;

            ZenbeZoVersaoDto pdvDto = new ZenbeZoVersaoDto();

            pdvDto.ArquivoAtualizacao = _pdvModel.ArquivoAtualizacao;
            pdvDto.tamanhoArquivo = _pdvModel.tamanhoArquivo;
            pdvDto.Versao = _pdvModel.Versao;

            return pdvDto;
        }

    }
}
