using MideZo.Models.ConcentradorNet;
using System.Collections.Generic;
using System.Data;

namespace EvneNex.ConcentradorNet.Interface
{
    /// <summary>
    /// Contract for moving integration files between store folders and the upload API. Salvar
    /// returns the saved model rather than a flag, so callers should continue with the returned
    /// instance. SalvarItem takes the caller's connection, so several items can share one
    /// connection. Calls that build item lists are keyed by filial. RecuperaListaIntegracaoArquivos
    /// and RecuperaListaIntegracaoArquivosItens take a raw criterion string instead.
    /// </summary>
    public interface IIntegracaoArquivoController
    {
        /// <summary>
        /// Recupera Lista de integracação
        /// </summary>
        /// <param name="criterioQuery"></param>
        /// <returns></returns>
        IList<MIntegracaoArquivo> RecuperaListaIntegracaoArquivos(string criterioQuery);
        /// <summary>
        /// Salva todos arquivos
        /// </summary>
        /// <returns></returns>
        MIntegracaoArquivo Salvar(MIntegracaoArquivo modelo);
        /// <summary>
        /// Exclui os registros por ID
        /// </summary>
        /// <returns></returns>
        bool Excluir(long id);
        /// <summary>
        /// Valida se pode ou não excluir
        /// </summary>
        /// <returns></returns>
        bool ValidaExclusao(int id);
        /// <summary>
        /// Salvar lista de arquivos
        /// </summary>
        /// <returns></returns>
        bool SalvarItem(MIntegracaoArquivoItem modelo, IDbConnection conexao);
        /// <summary>
        /// Lista de Diretorios e quantidades
        /// </summary>
        /// <param name="filial"></param>
        /// <returns></returns>
        IList<MIntegracaoArquivoDiretorio> RecuperaListaIntegracaoDiretorios(int filial);
        /// <summary>
        /// Marca arquivos como transmitido api
        /// </summary>
        /// <returns></returns>
        bool AtualizaStatusArquivos(IList<MIntegracaoArquivoItem> lista, EnumTipoDiretorio tipoDiretorio);
        /// <summary>
        /// Adiciona os arquivos na pasta Transmissao para enviar a Api
        /// </summary>
        /// <returns></returns>
        IList<MIntegracaoArquivoItem> AdicionarArquivosTransmissaoparaApi(int filial, int idIntegracao);
        /// <summary>
        /// Recupera Lista de arquivos dos itens da integração
        /// </summary>
        /// <param name="criterioQuery"></param>
        /// <returns></returns>
        IList<MIntegracaoArquivoItem> RecuperaListaIntegracaoArquivosItens(string criterioQuery);
        /// <summary>
        /// Salva todos arquivos no servidor, verifica se pode fazer cópia
        /// apenas no arquivos retornaods pela api 
        /// </summary>
        /// <returns></returns>
        IList<MIntegracaoArquivoItem> SalvaArquivosnoServidor(int filial, IList<MIntegracaoArquivoItem>  listaItens);
        /// <summary>
        /// Remove arquivo da pasta transserver para transmissao na api
        /// </summary>
        /// <returns></returns>
        bool MoverArquivosTransmissaoServidor(IList<MIntegracaoArquivoItem> listaItens);
    }

}
