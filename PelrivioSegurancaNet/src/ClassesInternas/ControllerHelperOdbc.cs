/*
 * Opens MySQL connections over ODBC, using the driver chosen by
 * ControllerFuncoes.RecuperaDriverODBC and credentials from ControllerKeys.
 * InstanciaConexaoOdbcporParametro first stores the cloud and OS flags in the shared
 * ControllerRepositorio.Ini and only then fetches the keys. ConectaODBC then builds the connection
 * string and opens it.
 */
using System;
using System.Data.Odbc;
using System.Reflection;
using static Pelrivio.Seguranca.Net.Models.MGlobal;

namespace Pelrivio.Seguranca.Net.ClassesInternas
{
    internal class ControllerHelperOdbc
    {
        /// <summary>
        /// Counts successful opens across all calls. When it reaches 50, the next connection string
        /// gets ConnectionReset and the count restarts, so with no failures the 51st, 101st and
        /// later opens carry it.
        /// </summary>
        private static long _pooling;

        public static OdbcConnection InstanciaConexaoOdbcporParametro(string servidor_, string nomeBanco_, string portaBanco_, bool pelrivioCloud_ = false, bool pelrivioOs_ = false, int aplicacao_ = -99)
        {
            ControllerRepositorio.Ini.PelrivioCloud = pelrivioCloud_;
            ControllerRepositorio.Ini.PelrivioOS = pelrivioOs_;

            var chave = ControllerKeys.RecuperaKeysApp((Enums.Aplicacao)aplicacao_);

            var modelo = new mConexao
            {
                Servidor = servidor_,
                PortaBanco = portaBanco_,
                NomeBanco = nomeBanco_,
                Usuario = chave.Usuario,
                Senha = chave.Senha
            };

            var conexao = ConectaODBC(modelo);

            return conexao;
        }

        private static OdbcConnection ConectaODBC(mConexao modelo_)
        {
            OdbcConnection con;

            try
            {
                var driverOdbc = ControllerFuncoes.RecuperaDriverODBC();

                var stringConexao = new OdbcConnectionStringBuilder
                {
                    Driver = driverOdbc.Name,
                };

                stringConexao.Add("Server", modelo_.Servidor.Replace("localhost", "127.0.0.1"));
                stringConexao.Add("Database", modelo_.NomeBanco);
                stringConexao.Add("Port", modelo_.PortaBanco);
                stringConexao.Add("User", modelo_.Usuario);
                stringConexao.Add("Password", modelo_.Senha);
                stringConexao.Add("Option", 3);
                stringConexao.Add("AllowUserVariables", true);
                stringConexao.Add("Pooling", true);
                stringConexao.Add("ConnectionLifeTime", 300);
                stringConexao.Add("maximumpoolsize", 100);

                if (_pooling.Equals(50L))
                {
                    stringConexao.Add("ConnectionReset", true);

                    _pooling = 0;
                }

                con = new OdbcConnection(stringConexao.ToString());
                con.Open();

                _pooling++;
            }
            catch (Exception ex_)
            {
                // Any failure is logged and yields null, including a null driver when none is
                // installed, so callers must check the result.
                ControllerLog.Excecao(ex_, MethodBase.GetCurrentMethod());
                con = null;
            }

            return con;
        }
        
    }
}
