/*
 * Turns an integration entity id into the relative API route that goes after the base URL. It
 * reads the route name and version from the scudra_entidades table, and callers concatenate the
 * result onto Http.BaseUrl.
 */
namespace MideZo.Model.Scudra
{
    using System;
    using System.Data;
    using EvneNex.DB;

    public static class EndPoint
    {
        #region CONSTANTES
        /// <summary>
        /// Route in the same version/name form that RecuperaRota produces.
        /// </summary>
        public const string TOKEN = "v1/auth";
        #endregion

        public static string RecuperaRota(int entidade)
        {
            try
            {
                string query = "select end_point, versao from scudra_entidades where id = " + entidade.ToString();

                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                using (IDataReader data = DBHelper.RecuperaReader(query, conexao))
                {
                    if (data.Read())
                    {
                        // Column 1 is the version and column 0 the route name, so versao 2 with
                        // end_point " Orders " gives v2/orders.
                        return $"v{data.GetInt32(1)}/{data.GetString(0).Trim().ToLower()}";
                    }
                    else
                    {
                        // An unknown entity id stops the caller here, before any URL is built or
                        // any request is sent.
                        throw new Exception($"Nenhum EndPoint foi encontrado para o ID de Entidade ({entidade}) informado.");
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
