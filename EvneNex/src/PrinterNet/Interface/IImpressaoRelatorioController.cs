using MideZo.Models.Geral;
using System.Collections.Generic;

namespace EvneNex.PrinterNet.Interface
{
    /// <summary>
    /// Interface para o controller de Impressão de Relatórios
    /// </summary>
    public interface IImpressaoRelatorioController
    {
        /// <summary>
        /// Recupera a fila de impressão de relatórios de acordo com os parametros informados
        /// </summary>
        /// <param name="criterioQuery">Parametros para a consulta dos dados</param>
        /// <returns></returns>
        List<MImpressaoRelatorio> RecuperaFila(string criterioQuery);

        /// <summary>
        /// Atualiza a tabela de status da impressora do cliente
        /// </summary>
        /// <param name="registros">parametros para atualização de status da impressora</param>
        /// <returns></returns>
        bool AtualizaStatusMinhasImpressoras(string registros);

        /// <summary>
        /// Retorna a lista de impressoras de relatorios configuradas para a filial em questão
        /// </summary>
        /// <param name="criterioQuery">Parametros para a consulta dos dados</param>
        /// <returns></returns>
        List<MImpressoraRelatorios> RecuperaListaImpressorasRelatorios(string criterioQuery);

        /// <summary>
        /// Deletar registros da fila de impressão
        /// </summary>
        /// <param name="ids">lista de ids separados por virgula</param>
        /// <returns></returns>
        bool DeletaRegistros(string ids);

        /// <summary>
        /// Atualiza o status de impressão para Impresso e desativa a impressão
        /// </summary>
        /// <param name="ids"></param>
        /// <returns></returns>
        bool AtualizaStatusImpressao(string ids, string status);

    }
}
