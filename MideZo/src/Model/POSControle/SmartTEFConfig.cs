/*
 * Holds the SmartTEF settings for one branch and builds endpoint URLs from them. SmartTEFConfig
 * reads the username, password, base URL and subscription token from the enabled integracao row
 * with integration id 20 for that branch. ApiUrl appends fixed paths to its BaseUrl, and
 * SmartTEFAuth uses both to request tokens.
 */
using System;
using System.Data;
using System.Reflection;

namespace MideZo.Model.POSControle
{
    /// <summary>
    /// Each method returns BaseUrl followed by a fixed path; a null BaseUrl yields just the path,
    /// because C# string concatenation treats null as empty.
    /// </summary>
    public static class ApiUrl
    {
        #region SMARTPOS - ENDPOINT
        public static string SmartPOSUrlAuth(SmartTEFConfig config)
        {
            return config.BaseUrl + "/v2/auth/token";
        }

        public static string SmartPOSUrlGetStatus(SmartTEFConfig config)
        {
            return config.BaseUrl + "/v3/smart-tef/get-status";
        }

        public static string SmartPOSUrlNewItem(SmartTEFConfig config)
        {
            return config.BaseUrl + "/v3/smart-tef/newItem";
        }        
        #endregion
    }

    public class SmartTEFConfig
    {
        public long Filial { get; set; }
        public string Usuario { get; set; }
        public string Senha { get; set; }
        public string Token { get; set; }
        public string BaseUrl { get; set; }

        /// <summary>
        /// When no enabled row matches, every property keeps its default (null strings, Filial 0)
        /// and no exception is raised.
        /// </summary>
        public SmartTEFConfig(int Filial, IDbConnection conexao_)
        {
            try
            {
                CarregaConfiguracao(Filial, conexao_);
            }
            catch (Exception)
            {
                throw;
            }
        }

        private void CarregaConfiguracao(int Filial, IDbConnection conexao_)
        {
            try
            {
                string sql = $"select filial, username, pwd, base_url, token \r\n                    from integracao where filial = {Filial} and id_integracao = 20 and habilitado = 1";

                // The query runs on a connection opened here for BancoConexao.velrivel, which the
                // using block disposes; the connection argument is not used for it. Errors are
                // logged and rethrown.
                using (IDbConnection conexao = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
                {
                    using (IDataReader readerConfig = LinearMonitorCommons.DB.DBHelper.RecuperaReader(sql, conexao, -1, CommandBehavior.Default))
                    {
                        if (EvneNex.DB.DBHelper.HasRow(readerConfig) && readerConfig.Read())
                        {
                            this.Filial = readerConfig.GetInt32(readerConfig.GetOrdinal("filial"));
                            this.Usuario = readerConfig.GetString(readerConfig.GetOrdinal("username"));
                            Senha = readerConfig.GetString(readerConfig.GetOrdinal("pwd"));
                            Token = readerConfig.GetString(readerConfig.GetOrdinal("token"));
                            BaseUrl = readerConfig.GetString(readerConfig.GetOrdinal("base_url"));
                        }
                    }
                }
            }
            catch (Exception e)
            {
                EvneNex.DB.DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod());
                throw;
            }
        }
    }

}
