/*
 * Defines transfer shapes for app versions: ZenbeZoVersaoDowngradeDto maps to snake_case member
 * names through DataContract, while ZenbeZoVersaoDto has no attributes and serializes by property
 * name.
 */
using System.Runtime.Serialization;
using DorveTo.Model.AtualizacaoAutomatica;

namespace DorveTo.DTO.AtualizacaoAutomatica.ZenbeZo
{
    [DataContract]
    public class ZenbeZoVersaoDowngradeDto
    {
        [DataMember(Name = "versao_atual")]
        public VersaoApp VersaoAtual { get; set; }

        [DataMember(Name = "versao_downgrade")]
        public VersaoApp VersaoDowngrade { get; set; }

        [DataMember(Name = "filial")]
        public int Filial { get; set; }

        [DataMember(Name = "arquivo")]
        public byte[] Arquivo { get; set; }
    }

    public class ZenbeZoVersaoDto
    {
        public byte[] ArquivoAtualizacao { get; set; }

        /// <summary>
        /// Not tied to ArquivoAtualizacao.Length by this class.
        /// </summary>
        public uint tamanhoArquivo { get; set; }

        public VersaoApp Versao { get; set; }
    }
}
