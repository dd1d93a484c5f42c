/*
 * Record maintenance kinds, numbered 0 to 5.
 */
namespace EvneNex.Model
{
    public enum tipoManutencaoRegistros
    {
        Indefinido = 0,
        ProcessamentoRegistros = 1,
        RecriarXMLFaltante = 2,
        RecriarArquivoZenbeZo = 3,
        ImportacaoColetor = 4,
        SalvarLogsPDV = 5,
        /// <summary>
        /// Each alias shares a value: Manutencao is 1, RecriarArquivo 3, importaColetor 4, pdvlogs
        /// 5.
        /// </summary>
        Manutencao = ProcessamentoRegistros,
        RecriarArquivo = RecriarArquivoZenbeZo,
        importaColetor = ImportacaoColetor,
        pdvlogs = SalvarLogsPDV
    }
}
