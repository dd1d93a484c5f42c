/*
 * Exposes the database helpers that the monitor's modules call as static methods, plus a local
 * connection enum and two MySQL error constants. Each method forwards to EvneNex.DB.DBHelper and
 * returns its result unchanged. Two calls change their arguments on the way: ConexaoBD converts
 * the local enum to the library's enum by number, and the parameterless
 * RetornaNomeTabelaTemporaria passes null as the table name.
 */
using System;
using System.Data;
using System.Threading.Tasks;
using EvneNex.DB;

namespace LinearMonitorCommons.DB
{
    /// <summary>
    /// Passes every call on to EvneNex.DB.DBHelper with the same arguments.
    /// </summary>
    public class DBHelper
    {
        public static bool maquinaConcentrado;

        public static string RecuperaCnpj()
        {
            return EvneNex.DB.DBHelper.RecuperaCnpj();
        }

        public static bool TabelaExistente(string nomeTabela, IDbConnection conexao_ = null)
        {
            return EvneNex.DB.DBHelper.TabelaExistente(nomeTabela, conexao_);
        }

        /// <summary>
        /// The default timeout of -1 and the command behavior go to the library as they are, so
        /// what -1 means is decided there.
        /// </summary>
        public static IDataReader RecuperaReader(string query_, IDbConnection conexao_, int timeOut_ = -1, CommandBehavior commandBehavior = System.Data.CommandBehavior.Default)
        {
            return EvneNex.DB.DBHelper.RecuperaReader(query_, conexao_, timeOut_, commandBehavior);
        }

        public static void CarregaConfiguracoes()
        {
            EvneNex.DB.DBHelper.CarregaConfiguracoes();
        }

        /// <summary>
        /// With no argument the call asks for velrivel, value 1, which every alias below also maps
        /// to.
        /// </summary>
        public static IDbConnection ConexaoBD(BancoConexao bancoConexao_ = BancoConexao.velrivel)
        {
            // The enum is cast by its number, so each BancoConexao value must match the numbering
            // of EvneNex.DB.BancoConexao.
            return EvneNex.DB.DBHelper.ConexaoBD((EvneNex.DB.BancoConexao)bancoConexao_);
        }

        public static string TrataCaracteresEspeciaisBD(string texto)
        {
            return EvneNex.DB.DBHelper.TrataCaracteresEspeciaisBD(texto);
        }

        public static string RetornaNomeTabelaTemporaria()
        {
            // Passes null, so the table-name default is whatever the library does with a null
            // name.
            return EvneNex.DB.DBHelper.RetornaNomeTabelaTemporaria(null);
        }

        public static string RetornaNomeTabelaTemporaria(string tabela_)
        {
            return EvneNex.DB.DBHelper.RetornaNomeTabelaTemporaria(tabela_);
        }

        public static string RecuperaNomeServicoMonitor()
        {
            return EvneNex.DB.DBHelper.RecuperaNomeServicoMonitor();
        }

        /// <summary>
        /// The library's task is awaited here, so a failure in the query surfaces at the caller's
        /// await.
        /// </summary>
        public static async Task<IDataReader> RecuperaReaderAsync(string query, IDbConnection conexao, CommandBehavior commandBehavior = CommandBehavior.Default)
        {
            return await EvneNex.DB.DBHelper.RecuperaReaderAsync(query, conexao, commandBehavior);
        }

        public static object RecuperaCampoReader(IDataReader dr_, string nomeCampo_)
        {
            return EvneNex.DB.DBHelper.RecuperaCampoReader(dr_, nomeCampo_);
        }

        /// <summary>
        /// Names that share a value are the same value: BancoConexao.Magnus ==
        /// BancoConexao.velrivel is true. Enum.ToString on value 1 returns one of these names, and
        /// which one is not guaranteed.
        /// </summary>
        public enum BancoConexao
        {
            mysql = 0,
            velrivel = 1,
            repositorio = 2,
            help_gman = 3,

            // Other names the monitor's modules use for the store database (velrivel).
            BDLinear = 1,
            BDMonitor = 1,
            Cadastro = 1,
            CentralNegocios = 1,
            CONNSecundaria = 1,
            Dados01 = 1,
            DBMySQL = 1,
            Entidade = 1,
            Linear = 1,
            LinearMonitor = 1,
            LinearPrincipal = 1,
            Local = 1,
            Magnus = 1,
            MYSQL = 1,
            MySql = 1,
            Mysql = 1,
            NEW = 1,
            Principal = 1,
            SG = 1,
            ViaSoft = 1,
            WebService = 1,
        }
    }

    public class MysqlConstants
    {
        /// <summary>
        /// MySQL's native error number for a duplicate key value.
        /// </summary>
        public const int NativeErrorChaveDuplicada = 1062;
        /// <summary>
        /// SQLSTATE class for an integrity constraint violation, which covers duplicate keys and
        /// other constraint errors.
        /// </summary>
        public const string SqlStatesEntradaDuplicada = "23000";
    }

}
