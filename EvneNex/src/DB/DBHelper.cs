/*
 * Gives the rest of the program static access to database operations by forwarding calls to an
 * EvneNex.Data database manager. Most members pass their arguments unchanged to one manager
 * instance shared through a static field, so any state that manager keeps is shared by every
 * caller. Two helpers do their own work: gvgpt rewrites a number written with a dot for thousands
 * and a comma for decimals, and RecuperaAssembly loads a DLL from disk and creates an object from
 * it. RecuperaAssembly reports its failures through the same manager's error logging.
 */
using System;
using System.Data;
using System.IO;
using System.Reflection;

namespace EvneNex.DB
{
    public class DBHelper

    {
        /// <summary>
        /// Created once, when the type is initialised, and reused by every call that goes through
        /// _databaseManager.
        /// </summary>
        private static readonly EvneNex.Data.IDatabaseManager databaseManagerInstance = new EvneNex.Data.DatabaseManager();

        /// <summary>
        /// Read on every forwarded call; it returns the shared instance and creates a new manager
        /// only if the field is null.
        /// </summary>
        private static EvneNex.Data.IDatabaseManager _databaseManager =>
                databaseManagerInstance ?? new EvneNex.Data.DatabaseManager();

        /// <summary>
        /// Read from the manager on each access rather than cached here, so it always reflects the
        /// manager's current value.
        /// </summary>
        public static bool maquinaConcentrado => _databaseManager.maquinaConcentrado;

        /// <summary>
        /// Atualiza o Parâmetro do Banco de Dados com Valor n-Informado
        /// </summary>
        /// <param name="c_chave">Chave a Ser Atualizada</param>
        /// <param name="novoValor">Novo Valor</param>
        /// <returns>Retorna um Boleano</returns>
        public static bool AtualizaParametro(string c_chave, string novoValor, int nEmpresa = 9999)
            => _databaseManager.AtualizaParametro(c_chave, novoValor, nEmpresa);
        public static bool CarregaConfiguracoes() => _databaseManager.CarregaConfiguracoes();
        public static bool ColunaExisteReader(IDataReader dr, string columnName)
            => _databaseManager.ColunaExisteReader(dr, columnName);
        /// <summary>
        /// With no argument the connection is chosen by BancoConexao.velrivel, the same default
        /// that the table-column checks use.
        /// </summary>
        public static IDbConnection ConexaoBD(BancoConexao bancoConexao_ = BancoConexao.velrivel)
            => _databaseManager.ConexaoBD(bancoConexao_);
        public static bool ExecucaoPermitida(string comando)
            => _databaseManager.ExecucaoPermitida(comando);
        /// <summary>
        /// The connection is required here and the result is a Data.hExecucao; a call with only a
        /// query, or a query and a bool, binds to the bool overload below.
        /// </summary>
        public static Data.hExecucao ExecutaInstrucaoSQL(string query_, IDbConnection conexao_, bool retornaErroExecucao_ = false, int timeOut_ = -1)
            => _databaseManager.ExecutaInstrucaoSQL(query_, conexao_, retornaErroExecucao_, timeOut_);
        /// <summary>
        /// The connection is optional here and comes last; the manager decides what a null
        /// connection means.
        /// </summary>
        public static bool ExecutaInstrucaoSQL(string query_, bool retornaErroExecucao_ = false, IDbConnection conexao_ = null)
            => _databaseManager.ExecutaInstrucaoSQL(query_, retornaErroExecucao_, conexao_);
        public static bool ExisteCampoTabela(string tabela_, string nomeCampo_, BancoConexao bancoConexao_ = BancoConexao.velrivel)
            => _databaseManager.ExisteCampoTabela(tabela_, nomeCampo_, bancoConexao_);
        public static bool ExisteCampoTabela_Leve(string tabela, string nomeCampo, IDbConnection conexao, BancoConexao bancoConexao = BancoConexao.velrivel)
            => _databaseManager.ExisteCampoTabela_Leve(tabela, nomeCampo, conexao, bancoConexao);
        public static bool ExisteTextoString(string texto_, string valor_)
            => _databaseManager.ExisteTextoString(texto_, valor_);
        /// <summary>
        /// Passed by ref, so the manager can change the caller's own variable, not just a copy.
        /// </summary>
        public static void FecharConexao(ref IDbConnection conexao_)
            =>  _databaseManager.FecharConexao(ref conexao_);
        public static bool HasRow(IDataReader reader_)
            => _databaseManager.HasRow(reader_);
        public static IDbConnection InstanciaConexaoBanco(Data.DBInfo banco)
            => _databaseManager.InstanciaConexaoBanco(banco);
        public static string LerNome(string sNomeTabela, string sCriterio, string sCampoRetorno, string sTipo = "C", string sApelido = "", string sOrdem = "", IDbConnection conexao_ = null)
            => _databaseManager.LerNome(sNomeTabela, sCriterio, sCampoRetorno, sTipo, sApelido, sOrdem, conexao_);
        public static string LerParametro(string c_chave, bool Zero = false, int nEmpresa = 9999)
            => _databaseManager.LerParametro(c_chave, Zero, nEmpresa);
        public static long RecordCountReader(IDataReader reader)
            => _databaseManager.RecordCountReader(reader);
        public static dynamic RecuperaCampoReader(IDataReader dr_, string nomeCampo_)
            => _databaseManager.RecuperaCampoReader(dr_, nomeCampo_);
        public static string RecuperaCnpj()
            => _databaseManager.RecuperaCnpj();
        public static BancoConexao RecuperaEnumConexao(IDbConnection conexao_)
            => _databaseManager.RecuperaEnumConexao(conexao_);
        public static long RecuperaLastId(IDbConnection conexao_)
            => _databaseManager.RecuperaLastId(conexao_);
        /// <summary>
        /// Unlike its neighbours this is an instance member, so it is called on a DBHelper object,
        /// yet it still uses the shared static manager.
        /// </summary>
        public DataTable RecuperaDataTable(string query, IDbConnection conexao)
            => _databaseManager.RecuperaDataTable(query, conexao);
        /// <summary>
        /// Overload of RecuperaLastId that takes a command instead of a connection.
        /// </summary>
        public static long RecuperaLastId(IDbCommand command)
            => _databaseManager.RecuperaLastId(command);
        public static string RecuperaNomeBanco(BancoConexao bancoConexao_)
            => _databaseManager.RecuperaNomeBanco(bancoConexao_);
        public static string RecuperaNomeServicoMonitor()
            => _databaseManager.RecuperaNomeServicoMonitor();
        public static long RecuperaQuantidadeRegistroTabela(string tabela_, IDbConnection conexao_, string criterio_ = null)
            => _databaseManager.RecuperaQuantidadeRegistroTabela(tabela_, conexao_, criterio_);
        public static IDataReader RecuperaReader(string query, IDbConnection conexao, int timeOut = -1, CommandBehavior commandBehavior = CommandBehavior.Default)
            => _databaseManager.RecuperaReader(query, conexao, timeOut, commandBehavior);
        public static System.Threading.Tasks.Task<IDataReader> RecuperaReaderAsync(string query, IDbConnection conexao, CommandBehavior commandBehavior = CommandBehavior.Default)
            => _databaseManager.RecuperaReaderAsync(query, conexao, commandBehavior);
        public static bool RepararTabela(string nomeTabela, string options)
            => _databaseManager.RepararTabela(nomeTabela, options);
        public static bool RepararTabela(string nomeTabela, string options, string nomeBanco)
            => _databaseManager.RepararTabela(nomeTabela, options, nomeBanco);
        public static string RetornaNomeTabelaTemporaria(string prefixo)
            => _databaseManager.RetornaNomeTabelaTemporaria(prefixo);
        public static string RetornaNomeTabelaTemporaria()
            => _databaseManager.RetornaNomeTabelaTemporaria();
        public static object RetornoDefaultVariavel(string tipoVariavel_)
            => _databaseManager.RetornoDefaultVariavel(tipoVariavel_);
        public static T RetornoDefaultVariavel<T>()
            => _databaseManager.RetornoDefaultVariavel<T>();
        public static bool TabelaExistente(string nomeTabela, IDbConnection conexao_ = null)
            => _databaseManager.TabelaExistente(nomeTabela, conexao_);
        public static bool TabelaExistenteComando(string comando)
            => _databaseManager.TabelaExistenteComando(comando);
        public static bool TabelaSaudavel(string nomeTabela)
            => _databaseManager.TabelaSaudavel(nomeTabela);
        public static bool TabelaSaudavel(string nomeTabela, string nomeBanco)
            => _databaseManager.TabelaSaudavel(nomeTabela, nomeBanco);
        /// <summary>
        /// Uses a new DatabaseManager for each call rather than the shared instance, so the test
        /// does not go through the shared manager.
        /// </summary>
        public static bool TestarConexaoBancoDados()
            => new Data.DatabaseManager().TestarConexaoBancoDados();
        public static string TrataCaracteresEspeciaisBD(string texto)
            => _databaseManager.TrataCaracteresEspeciaisBD(texto);
        public static void TrataErroLog(Exception ex_, MethodBase metodo_, string observacoes_ = null)
             => _databaseManager.TrataErroLog(ex_, metodo_, observacoes_);
        public static bool TriggerExistente(string nomeTrigger, IDbConnection conexao_ = null)
            => _databaseManager.TriggerExistente(nomeTrigger, conexao_);

        /// <summary>
        /// Converte um valor numérico no formato brasileiro (ex.: 1.234,56) para o formato do banco (ex.: 1234.56)
        /// </summary>
        /// <param name="sEntrada">Valor a ser convertido</param>
        /// <returns></returns>
        public static string gvgpt(string sEntrada)
        {
            // An empty string or the literal "0.00" returns "0" straight away. Null is not caught
            // here and fails at the Replace below with a NullReferenceException.
            if (sEntrada == "" || sEntrada == "0.00")
                return "0";
            // Dots are removed first so that the comma can then become the only decimal point:
            // "1.234,56" becomes "1234,56".
            sEntrada = sEntrada.Replace(".", "");
            // Turns the decimal comma into a dot, so "1234,56" becomes "1234.56".
            return sEntrada.Replace(",", ".");

        }

        /// <summary>
        /// Recupera o Assembly (Dll)
        /// </summary>
        /// <param name="pathDll">String caminho completo</param>
        /// <param name="nameSpace_">NameSpace.Calsse</param>
        /// <returns></returns>
        public static object RecuperaAssembly(string pathDll, string nameSpace_)
        {
            try
            {
                // The FileInfo constructor throws on a malformed path, and the catch below turns
                // that into a null return.
                FileInfo file = new FileInfo(pathDll);

                // Checks that the file exists before loading, so a missing DLL gives an error that
                // names the path.
                if (!file.Exists)
                    throw new Exception("Dll: " + pathDll + " não encontrada no local especificado.");

                // FullName makes LoadFrom use the absolute path even if pathDll was relative.
                var dll = Assembly.LoadFrom(file.FullName);
                // Passing true makes GetType throw when nameSpace_ does not name a type in the
                // DLL. CreateInstance needs a public parameterless constructor, and any failure
                // goes to the catch.
                return Activator.CreateInstance(dll.GetType(nameSpace_, true));
            }
            catch (Exception ex)
            {
                // Every failure is logged through the manager's TrataErroLog together with this
                // method's MethodBase.
                TrataErroLog(ex, MethodBase.GetCurrentMethod());
                // Null is the only signal of failure, so callers must check for it before casting
                // the result.
                return null;
            }
        }

    }
}
