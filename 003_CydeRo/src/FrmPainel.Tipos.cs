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

        /// <summary>Arquivo a recriar ou reprocessar: o XML da NFC-e ou o RV do PDV.</summary>
        public enum TipoArquivoRecriar
        {
            XML,
            RV
        }
    }
}
