/*
 * Reads the integration queue table centralnegocios_sgweb. For one entity, IntegracoesPendentes
 * returns rows with operacao above zero that either carry no error or failed with selected HTTP
 * status codes. These rows come back ordered by id, each mapped into a FilaSGWeb.
 * ExisteIntegracaoPendente only tells whether a central still has any queued row with operacao
 * below 5.
 */
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Net.Http;
using System.Text;
using EvneNex.DB;

namespace MideZo.Model.SGWeb.Central
{
    public class FilaSGWeb:BaseModel
    {
        public int Operacao { get; set; }

        public int CentralCodigo { get; set; }

        public string Json { get; set; }

        /// <summary>
        /// Dates are kept as text produced by Convert.ToString in the current culture's format, and
        /// stay null when the column is NULL.
        /// </summary>
        public string DataHoraIntegracao { get; set; }

        public string Entidade { get; set; }

        public bool PossuiErro { get; set; }

        public string MensagemErro { get; set; }

        public string DataHoraErro { get; set; }

        public static List<FilaSGWeb> IntegracoesPendentes(string entidade)
        {
            try
            {
                List<FilaSGWeb> integracoes = new List<FilaSGWeb>();

                // Backslashes and single quotes are doubled so the entity fits in the quoted
                // literal; null is treated as an empty string.
                string entidadeSql = (entidade ?? string.Empty).Replace("\\", "\\\\").Replace("'", "''");

                string sql = $"select id, entidade, central_negocios_codigo, operacao, possui_erro, mensagem_erro, data_hora_integracao, data_hora_erro,";
                // Carriage returns and line feeds inside the stored JSON become spaces and the
                // result is trimmed, so Json comes back as a single line.
                sql += $" trim(replace(replace(replace(json,':null',':null'), char(13), ' '), char(10), ' ')) as json";
                sql += $" from centralnegocios_sgweb";
                // Rows with an error are still returned when their HTTP code is 401, 408, 502, 503
                // or 504; for example, an errored row with 503 is picked again, while one with 500
                // is not.
                sql += $" where (possui_erro = 0 or http_codigo_retorno in (401,408,502,503,504))";
                sql += $" and entidade = '{entidadeSql}' and operacao > 0";
                sql += $" order by id";

                using (IDbConnection cx = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using(IDataReader dr = DBHelper.RecuperaReader(sql, cx, -1, CommandBehavior.Default))
                    {
                        while (dr.Read())
                        {
                            // entidade, json and mensagem_erro are read with GetString without an
                            // IsDBNull check, so those columns must hold a value; possui_erro
                            // counts as an error only when it equals 1.
                            FilaSGWeb integracao = new FilaSGWeb() 
                            {
                                Id = dr.GetInt32(dr.GetOrdinal("id")),
                                Entidade = dr.GetString(dr.GetOrdinal("entidade")),
                                CentralCodigo = dr.GetInt32(dr.GetOrdinal("central_negocios_codigo")),
                                Json = dr.GetString(dr.GetOrdinal("json")),
                                Operacao = dr.GetInt32(dr.GetOrdinal("operacao")),
                                PossuiErro = dr.GetInt32(dr.GetOrdinal("possui_erro")) == 1,
                                MensagemErro = dr.GetString(dr.GetOrdinal("mensagem_erro"))
                            };

                            if (!dr.IsDBNull(dr.GetOrdinal("data_hora_integracao")))
                            {
                                integracao.DataHoraIntegracao = Convert.ToString(dr.GetDateTime(dr.GetOrdinal("data_hora_integracao")));
                            }

                            if (!dr.IsDBNull(dr.GetOrdinal("data_hora_erro")))
                            {
                                integracao.DataHoraErro = Convert.ToString(dr.GetDateTime(dr.GetOrdinal("data_hora_erro")));
                            }

                            integracoes.Add(integracao);
                        }
                    }
                }

                // An empty list is returned when no row matches.
                return integracoes;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Verifica se existe item pendente de integração para uma determinada central
        /// </summary>
        public static bool ExisteIntegracaoPendente(long codigoCentral)
        {
            try
            {
                // LIMIT 1 is enough for an existence test; unlike IntegracoesPendentes, this also
                // counts rows with operacao zero or below and ignores the error columns.
                string sql = $"select id from centralnegocios_sgweb where central_negocios_codigo = {codigoCentral} and operacao < 5 limit 1";

                using (IDbConnection cx = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader dr = DBHelper.RecuperaReader(sql, cx, -1, CommandBehavior.Default))
                    {
                        return dr.Read();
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
