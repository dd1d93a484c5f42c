using System.Collections.Generic;
using System.Data;
using System.Reflection;
using EvneNex.Data;
using EvneNex.DB;
using EvneNex.Model;

namespace EvneNex.Interface
{
    /// <summary>
    /// Helper contract for queries, parameters and logging. Unlike IDatabaseManager, its single
    /// ExecutaInstrucaoSQL takes the connection as an optional second argument and returns
    /// hExecucao.
    /// </summary>
    public interface IDBHelperController
    {
        long ProximoCodigo(string tabela, string campo, string criterioQuery = null);

        string LerNome(string sNomeTabela, string sCriterio, string sCampoRetorno, string sTipo = "C", string sApelido = "", string sOrdem = "", IDbConnection conexao_ = null);

        /// <summary>
        /// Argument order differs from IDatabaseManager.RecuperaQuantidadeRegistroTabela: here
        /// criterio_ comes before the optional connection.
        /// </summary>
        long RecuperaQuantidadeRegistroTabela(string tabela_, string criterio_ = null, IDbConnection conexao_ = null);

        IDbConnection ConexaoBD(BancoConexao bancoConexao_ = BancoConexao.velrivel);
        void FecharConexao(ref IDbConnection conexao);

        IDataReader RecuperaReader(string query_, IDbConnection conexao_, int timeOut_ = -1);
        object RecuperaCampoReader(IDataReader dr_, string nomeCampo_);
        bool HasRow(IDataReader reader);


        /// <summary>
        /// nEmpresa defaults to 9999, whereas RecuperaParametro below defaults codigoEmpresa to -1.
        /// </summary>
        string LerParametro(string c_chave, bool Zero = false, int nEmpresa = 9999);
        hExecucao ExecutaInstrucaoSQL(string query_, IDbConnection conexao_ = null, bool retornaErroExecucao_ = false, int timeOut_ = -1);

        /// <summary>
        /// Defaults to mysql, not to velrivel like ConexaoBD above.
        /// </summary>
        List<MSchemaBanco> RecuperaShemaTabela(string tabela, BancoConexao bancoConexao = BancoConexao.mysql);

        object InstanciaLinearUtil();

        void FinalizaLinearUtil();

        /// <summary>
        /// Recuperar parametros do monitor da tabela geral_configuracao
        /// </summary>
        /// <typeparam name="T">Tipo da variavel que se espear que seja recuperado</typeparam>
        /// <param name="chave">Chave do configuração a ser recuperada</param>
        /// <param name="codigoEmpresa">Codigo da empresa quando for configuração especifica</param>
        /// <returns></returns>
        T RecuperaParametro<T>(string chave, int codigoEmpresa = -1);

        string TrataCaracteresEspeciaisBD(string texto);
        void TrataErroLog(System.Exception ex_, MethodBase metodo_, string observacoes_ = null);
        bool TestarConexaoBancoDados();
        string RecuperaHashSHA256Arquivo(string diretorioArquivo);
    }
}
