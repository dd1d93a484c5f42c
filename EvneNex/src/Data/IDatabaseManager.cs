/*
 * Declares the database access contract: opening and closing connections, running SQL text,
 * reading rows through IDataReader, reading and writing parameters, checking tables, columns and
 * triggers, and logging errors. The members that take an IDbConnection let a caller open one
 * connection with ConexaoBD or InstanciaConexaoBanco, use it across several calls and then pass it
 * to FecharConexao, whose ref parameter lets the implementation assign to the caller's variable.
 */
using MideZo.Models.ConcentradorNet;
using RenveLio.Entities;
using System.Data;
using System.Threading.Tasks;
using EvneNex.DB;

namespace EvneNex.Data
{
    /// <summary>
    /// Database access contract. Most members that pick a database take a BancoConexao and default
    /// to velrivel.
    /// </summary>
    public interface IDatabaseManager
    {
        bool maquinaConcentrado { get; set; }

        /// <summary>
        /// Shares the nEmpresa default of 9999 with LerParametro, so a write and a read that both
        /// omit it address the same company.
        /// </summary>
        bool AtualizaParametro(string c_chave, string novoValor, int nEmpresa = 9999);
        bool CarregaConfiguracoes();
        bool ColunaExisteReader(IDataReader dr, string columnName);
        IDbConnection ConexaoBD(BancoConexao bancoConexao_ = BancoConexao.velrivel);
        bool ExecucaoPermitida(string comando);
        /// <summary>
        /// The second argument picks the overload: ExecutaInstrucaoSQL(sql) or (sql, true) binds to
        /// the bool overload below, while (sql, conexao) binds here and returns hExecucao.
        /// </summary>
        hExecucao ExecutaInstrucaoSQL(string query_, IDbConnection conexao_, bool retornaErroExecucao_ = false, int timeOut_ = -1);
        bool ExecutaInstrucaoSQL(string query_, bool retornaErroExecucao_ = false, IDbConnection conexao_ = null);
        bool ExisteCampoTabela(string tabela_, string nomeCampo_, BancoConexao bancoConexao_ = BancoConexao.velrivel);
        /// <summary>
        /// Unlike ExisteCampoTabela, this one requires a connection from the caller.
        /// </summary>
        bool ExisteCampoTabela_Leve(string tabela, string nomeCampo, IDbConnection conexao, BancoConexao bancoConexao = BancoConexao.velrivel);
        bool ExisteTextoString(string texto_, string valor_);
        void FecharConexao(ref IDbConnection conexao_);
        bool HasRow(IDataReader reader_);
        IDbConnection InstanciaConexaoBanco(DBInfo banco);
        string LerNome(string sNomeTabela, string sCriterio, string sCampoRetorno, string sTipo = "C", string sApelido = "", string sOrdem = "", IDbConnection conexao_ = null);
        string LerParametro(string c_chave, bool Zero = false, int nEmpresa = 9999);
        long RecordCountReader(IDataReader reader);
        object RecuperaCampoReader(IDataReader dr_, string nomeCampo_);
        string RecuperaCnpj();
        DataTable RecuperaDataTable(string query_, IDbConnection conexao_);
        BancoConexao RecuperaEnumConexao(IDbConnection conexao_);
        long RecuperaLastId(IDbConnection conexao_);
        long RecuperaLastId(IDbCommand command);
        string RecuperaNomeBanco(BancoConexao bancoConexao_);
        string RecuperaNomeServicoMonitor();
        long RecuperaQuantidadeRegistroTabela(string tabela_, IDbConnection conexao_, string criterio_ = null);
        /// <summary>
        /// Both reader members take the caller's connection; only this synchronous one accepts a
        /// timeout, which defaults to -1.
        /// </summary>
        IDataReader RecuperaReader(string query, IDbConnection conexao, int timeOut = -1, CommandBehavior commandBehavior = CommandBehavior.Default);
        Task<IDataReader> RecuperaReaderAsync(string query, IDbConnection conexao, CommandBehavior commandBehavior = CommandBehavior.Default);
        bool RepararTabela(string nomeTabela, string options);
        /// <summary>
        /// The overloads with nomeBanco name the database explicitly and the shorter ones omit it,
        /// as with the TabelaSaudavel pair.
        /// </summary>
        bool RepararTabela(string nomeTabela, string options, string nomeBanco);
        string RetornaNomeTabelaTemporaria(string prefixo);
        string RetornaNomeTabelaTemporaria();
        object RetornoDefaultVariavel(string tipoVariavel_);
        /// <summary>
        /// The generic form picks the type through T; the other takes a type name string.
        /// </summary>
        T RetornoDefaultVariavel<T>();
        bool TabelaExistente(string nomeTabela, IDbConnection conexao_ = null);
        bool TabelaExistenteComando(string comando);
        bool TabelaSaudavel(string nomeTabela);
        bool TabelaSaudavel(string nomeTabela, string nomeBanco);
        bool TestarConexaoBancoDados();
        string TrataCaracteresEspeciaisBD(string texto);
        void TrataErroLog(System.Exception ex_, System.Reflection.MethodBase metodo_, string observacoes_ = null);
        bool TriggerExistente(string nomeTrigger, IDbConnection conexao_ = null);
    }
}
