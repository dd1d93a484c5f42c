/*
 * Reads and writes rows of the `integracao` table over the Emporium connection. Lookups build
 * their select through BuscarIntegracoes and map the first row either into a generic
 * Integracao<T>, whose credentials fill themselves from the same reader, or into an
 * IntegracaoCompleta that carries every column. BusinessException passes through unlogged, while
 * any other failure is logged when a logger exists and then rethrown. Saving uses REPLACE INTO
 * with parameters for the text fields and writes the generated id back into records that had none.
 */
using ZenriVan.Exceptions;
using ZenriVan.Interfaces;
using ZenriVan.Models;
using ZenriVan.Enums; // Adicionado para usar os métodos da Enum
using System;
using System.Data;
using MySql.Data.MySqlClient;
using EvneNex.DB;
using RenveLio.Logging;

namespace ZenriVan.Repositories
{
    public class IntegracaoRepository : IIntegracaoRepository
    {
        /// <summary>
        /// Logger para registrar eventos do IntegracaoRepository
        /// </summary>
        private readonly IGalnoNor _logger;
        
        /// <summary>
        /// Construtor da classe IntegracaoRepository
        /// </summary>
        public IntegracaoRepository(IGalnoNor logger)
        {
            // The logger may be null; every use goes through `?.`, so a null logger only turns
            // logging off.
            _logger = logger;
        }
        
        #region Métodos Privados

        /// <summary>
        /// Preenche os dados da integração com base no DataReader
        /// </summary>
        /// <param name="reader">Reader com os dados da integração</param>
        private Models.Integracao<T> Preencher<T>(IDataReader reader) where T : IIntegracaoCredentials, new()
        {
            var integracao = new Models.Integracao<T>();
            // A NULL base_url reads as an empty string, so it ends up as "/".
            var baseUrl = reader["base_url"].ToString().Trim();
            // Forces a trailing slash so relative paths can be appended: "api/v1" becomes
            // "api/v1/", while "api/v1/" stays as it is.
            integracao.BaseUrl = baseUrl.EndsWith("/") ? baseUrl : $"{baseUrl}/";
            integracao.Nome = reader["nome_integracao"].ToString();
            // The credentials type T reads whatever columns it needs from the same current row.
            integracao.Credentials.Preencher(reader);
            integracao.Habilitado = Convert.ToBoolean(reader["HABILITADO"]);
            return integracao;
        }

        /// <summary>
        /// Preenche os dados da integração com base no DataReader
        /// </summary>
        /// <param name="reader">Reader com os dados da integração</param>
        private Models.IntegracaoCompleta Preencher(IDataReader reader)
        {
            var integracao = new Models.IntegracaoCompleta();
            var baseUrl = reader["base_url"].ToString().Trim();
            integracao.Id = Convert.ToInt32(reader["ID"]);
            integracao.BaseUrl = baseUrl.EndsWith("/") ? baseUrl : $"{baseUrl}/";
            integracao.Nome = reader["NOME_INTEGRACAO"].ToString();
            integracao.ClientId = reader["client_id"].ToString();
            integracao.ClientSecret = reader["client_secret"].ToString();
            integracao.Token = reader["token"].ToString();
            integracao.Username = reader["username"].ToString();
            integracao.Password = reader["pwd"].ToString();
            integracao.Filial = Convert.ToInt32(reader["FILIAL"]);
            // The enum value is parsed case-insensitively from the stored name; a name that
            // matches no TipoIntegracao member makes Enum.Parse throw, and CarregarIntegracao then
            // logs and rethrows it.
            integracao.TipoIntegracao = (TipoIntegracao)Enum.Parse(typeof(TipoIntegracao), reader["NOME_INTEGRACAO"].ToString(), true);
            integracao.Versao = reader["versao"].ToString();
            integracao.Habilitado = Convert.ToBoolean(reader["HABILITADO"]);
            return integracao;
        }
        
        /// <summary>
        /// Busca integrações no banco de dados
        /// </summary>
        /// <param name="cn">Conexão com o banco de dados</param>
        /// <param name="integracao">Tipo de integração a ser buscada</param>
        /// <param name="filial">Filial da integração</param>
        /// <param name="versao">Versão da integração (opcional)</param>
        /// <returns>Reader com os dados da integração</returns>
        private IDataReader BuscarIntegracoes(IDbConnection cn, TipoIntegracao integracao, int filial, string versao = "")
        {
            var nomeIntegracao = integracao.ToNomeIntegracao();
            var condicao = "";
            
            // The version filter is added only when a version is given, and its quotes are escaped
            // so the value stays inside the SQL literal.
            if (!string.IsNullOrEmpty(versao))
            {
                condicao = $" and versao = '{MySqlHelper.EscapeString(versao)}'";
            }
            
            // `limit 1` returns at most one row, so when several versions exist for the same name
            // and filial and no version is given, the server decides which row comes back.
            return DBHelper.RecuperaReader(
                $"select * from integracao where nome_integracao = '{nomeIntegracao}' and filial = {filial} {condicao} limit 1",
                cn
            );
        }

        /// <summary>
        /// Adiciona um parâmetro ao comando
        /// </summary>
        /// <param name="comando">Comando a receber o parâmetro</param>
        /// <param name="nome">Nome do parâmetro</param>
        /// <param name="valor">Valor do parâmetro</param>
        private static void AdicionarParametro(IDbCommand comando, string nome, object valor)
        {
            var parametro = comando.CreateParameter();
            parametro.ParameterName = nome;
            // Every value is sent as text, and null becomes an empty string, so a null Token is
            // stored as "".
            parametro.Value = valor?.ToString() ?? "";
            comando.Parameters.Add(parametro);
        }

        #endregion
        
        public Models.Integracao<T> CarregarIntegracao<T>(TipoIntegracao integracao, int filial, string versao = "") where T : IIntegracaoCredentials, new()
        {
            try
            {
                var nomeIntegracao = integracao.ToNomeIntegracao();
                using (var cn = DBHelper.ConexaoBD(BancoConexao.Emporium))
                {
                    using (var reader = BuscarIntegracoes(cn, integracao, filial, versao))
                    {
                        // Only the first row is read; an empty result falls through to the
                        // not-registered exception.
                        if (reader.Read())
                        {
                            return Preencher<T>(reader);
                        }
                        
                        throw new IntegracaoNaoCadastradaException(nomeIntegracao);
                    }
                }
            }
            catch (BusinessException ex)
            {
                // `throw;` rethrows without logging and keeps the original stack trace.
                throw;
            }
            catch (Exception ex)
            {
                _logger?.LogError(ex, $"Erro inesperado ao recarregar dados da integracao {integracao.ToNomeIntegracao()}", "", true);

                throw;
            }
        }

        /// <summary>
        /// Every row is mapped with the same T, whatever integration the row belongs to; the result
        /// is an empty list when nothing matches.
        /// </summary>
        public System.Collections.Generic.List<Models.Integracao<T>> Todos<T>(bool apenasHabilitados = false) where T : IIntegracaoCredentials, new()
        {
            try
            {
                var integracoes = new System.Collections.Generic.List<Models.Integracao<T>>();

                using (var cn = DBHelper.ConexaoBD(BancoConexao.Emporium))
                {
                    var sql = "select * from integracao ";
                    if (apenasHabilitados)
                    {
                        // Only rows with habilitado = 1 count as enabled here.
                        sql += " where habilitado = 1";
                    }
                    using (var reader = DBHelper.RecuperaReader(sql, cn))
                    {
                        while (reader.Read())
                        {
                            integracoes.Add(Preencher<T>(reader));
                        }
                    }
                }

                return integracoes;
            }
            catch (BusinessException ex)
            {
                throw;
            }
            catch (Exception ex)
            {
                _logger?.LogError(ex, "Erro ao carregar todas as integrações", "", true);
                throw;
            }
        }

        /// <summary>
        /// Same flow as the generic overload, but it fills every column, including the parsed
        /// TipoIntegracao.
        /// </summary>
        public ZenriVan.Models.IntegracaoCompleta CarregarIntegracao(TipoIntegracao integracao, int filial, string versao = "")
        {
            try
            {
                var nomeIntegracao = integracao.ToNomeIntegracao();
                using (var cn = DBHelper.ConexaoBD(BancoConexao.Emporium))
                {
                    using (var reader = BuscarIntegracoes(cn, integracao, filial, versao))
                    {
                        if (reader.Read())
                        {
                            return Preencher(reader);
                        }
                        
                        throw new IntegracaoNaoCadastradaException(nomeIntegracao);
                    }
                }
            }
            catch (BusinessException ex)
            {
                throw;
            }
            catch (Exception ex)
            {
                _logger?.LogError(ex, $"Erro inesperado ao recarregar dados da integracao {integracao.ToNomeIntegracao()}", "", true);
                throw;
            }
        }

        public void SalvarIntegracao(Models.IntegracaoCompleta integracao)
        {
            string sql = "replace into integracao (";
            string valorSql = "(";

            // With a known Id, the id and dtimplantacao columns are written too, so REPLACE
            // overwrites the row with that key and resets dtimplantacao to today. With Id 0 both
            // columns are left to the database.
            if (integracao.Id != 0)
            {
                sql += "id, dtimplantacao, ";
                valorSql += $"{integracao.Id}," +
                $"'{DateTime.Now.ToString("yyyy-MM-dd")}',";
            }

            sql += "NOME_INTEGRACAO, FILIAL, id_integracao, base_url, habilitado, client_id, client_secret, token, username, pwd, versao) values ";
            // Numbers and the flag are written inline; for example Filial 3, IdIntegracao 7 and
            // Habilitado true give "@nomeIntegracao, 3, 7 ,@baseUrl, 1, @clientId, ...".
            valorSql +=
                "@nomeIntegracao, " +
                $"{integracao.Filial}, " +
                $"{integracao.IdIntegracao} ," +
                "@baseUrl, " +
                $"{Convert.ToInt16(integracao.Habilitado)}, " +
                "@clientId, " +
                "@clientSecret, " +
                "@token, " +
                "@username, " +
                "@password, " +
                "@versao)";

            sql += valorSql;

            using (var cn = DBHelper.ConexaoBD(BancoConexao.Emporium))
            {
                using (var sqlcommand = cn.CreateCommand())
                {
                    sqlcommand.CommandText = sql;
                    // Parameter names must match the placeholders in valorSql exactly, or the
                    // command fails.
                    AdicionarParametro(sqlcommand, "@nomeIntegracao", integracao.NomeIntegracao);
                    AdicionarParametro(sqlcommand, "@baseUrl", integracao.BaseUrl);
                    AdicionarParametro(sqlcommand, "@clientId", integracao.ClientId);
                    AdicionarParametro(sqlcommand, "@clientSecret", integracao.ClientSecret);
                    AdicionarParametro(sqlcommand, "@token", integracao.Token);
                    AdicionarParametro(sqlcommand, "@username", integracao.Username);
                    AdicionarParametro(sqlcommand, "@password", integracao.Password);
                    AdicionarParametro(sqlcommand, "@versao", integracao.Versao);
                    sqlcommand.ExecuteNonQuery();

                    // Only new records get their id back, read from the same command right after
                    // the insert.
                    if (integracao.Id == 0)
                    {
                        integracao.Id = Convert.ToInt32(DBHelper.RecuperaLastId(sqlcommand));
                    }
                }
            }
        }

        public void ExcluirIntegracao(int id)
        {
            // Deletes by id alone; an id that does not exist removes nothing.
            DBHelper.ExecutaInstrucaoSQL($"delete from integracao where id = {id}");
        }
    }
}
