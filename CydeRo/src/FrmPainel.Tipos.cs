namespace CydeRo
{
    public partial class FrmPainel
    {
        /// <summary>Ações do menu de contexto do monitor NFC-e (ExecutarFuncaoNFCe).</summary>
        public enum TipoFuncao
        {
            ConsultaChave,
            CancelarNFCe,
            VerificarPendente,
            RecriarXML_PDV,
            RecriarRV_PDV,
            ReprocessarXML,
            ReprocessarRV,
            InutilizarNumeracao,
            ProcessarContingencia,
            ExportarXML
        }

        /// <summary>Como WSFiltros.numeroInicial/numeroFinal são lidos (tipoConsulta): por RV ou pelo número do documento.</summary>
        public enum tipoPesquisa
        {
            porRV = 1,
            porNumeroDocumento = 2
        }

        /// <summary>
        /// Arquivo a recriar ou reprocessar (XML da NFC-e, RV ou TF do PDV); o valor vai em
        /// WSFiltros.tipoProcessamento e volta como tipoproc dos registros de recriação.
        /// </summary>
        public enum TipoArquivoRecriar
        {
            XML = 1,
            RV = 2,
            TF = 3
        }
    }
}
