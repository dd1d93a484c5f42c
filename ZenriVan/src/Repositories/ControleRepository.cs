/*
 * Keeps per-branch export control rows in MySQL tables whose names the caller passes in.
 * CriarControle creates a table if it is absent, AtualizaControle writes a row, and BuscarControle
 * and BuscarDataUlitimaExportacaoControle read it back. Each table is keyed by filial, so a branch
 * has at most one row and each write overwrites it. Names go through NomeTabelaValido before they
 * are spliced into SQL text, because identifiers cannot be passed as parameters; filial is an int
 * and is interpolated directly. Tentativas is a separate retry helper that does not touch the
 * tables.
 */
using ZenriVan.Interfaces;
using ZenriVan.Models;
using MySql.Data.MySqlClient;
using System;
using System.Data;
using EvneNex.DB;

namespace ZenriVan.Repositories
{
    public class ControleRepository : BaseRepository, IControleRepository
    {
        private string QueryTabelaControle(string nomeTabela)
        {
            // possui_erro defaults to 0 and data_ultima_exportacao may be NULL, which Fill later
            // turns into DateTime.MinValue.
            return $@"CREATE TABLE IF NOT EXISTS `{nomeTabela}` (`filial` INT(11) NOT NULL,`data_ultima_exportacao` DATETIME NULL DEFAULT NULL,`possui_erro` SMALLINT(1) NOT NULL DEFAULT '0',`json_envio` MEDIUMTEXT NULL DEFAULT NULL,`json_resposta` MEDIUMTEXT NULL DEFAULT NULL,PRIMARY KEY (`filial`))";
        }

        private string QueryBuscaControle(string nomeTabela, int filial)
        {
            return $@"SELECT * FROM `{nomeTabela}` where filial = {filial}";
        }

        private string QueryAtualizaControle(string nomeTabela)
        {
            // REPLACE INTO removes any row with the same filial and inserts the new one, so MySQL
            // reports 2 affected rows on an overwrite and 1 on a first insert; both make
            // AtualizaControle return true.
            return $@"replace into `{nomeTabela}` (filial, data_ultima_exportacao, possui_erro, json_envio, json_resposta) values (@filial, @data_ultima_exportacao, @possui_erro, @json_envio, @json_resposta)";
        }

        /// <summary>
        /// Allows only letters, digits and underscores; char.IsLetterOrDigit also accepts non-ASCII
        /// letters such as 'ç'. Null, empty or whitespace names are rejected.
        /// </summary>
        private bool NomeTabelaValido(string nomeTabela)
        {
            if (string.IsNullOrWhiteSpace(nomeTabela)) return false;
            foreach (char ch in nomeTabela)
            {
                if (!(char.IsLetterOrDigit(ch) || ch == '_')) return false;
            }
            return true;
        }

        public bool AtualizaControle(string nome, Controle dadosControle)
        {
            // Unlike the read methods, which return null on a bad name, a write with an invalid
            // name throws ArgumentException.
            if (!NomeTabelaValido(nome)) throw new ArgumentException("Nome da tabela de controle inválido.", nameof(nome));
            using (var conn = DBHelper.ConexaoBD(BancoConexao.Gpos))
            {
                using (var c = conn.CreateCommand())
                {
                    c.CommandText = QueryAtualizaControle(nome);

                    c.Parameters.Add(new MySqlParameter("@filial", dadosControle.Filial));
                    c.Parameters.Add(new MySqlParameter("@data_ultima_exportacao", dadosControle.DataUltimaExportacao));
                    // Convert.ToInt16 maps true to 1 and false to 0 for the SMALLINT column.
                    c.Parameters.Add(new MySqlParameter("@possui_erro", Convert.ToInt16(dadosControle.PossuiErro)));
                    // Null JSON texts are stored as empty strings rather than NULL.
                    c.Parameters.Add(new MySqlParameter("@json_envio", dadosControle.JsonEnvio ?? string.Empty));
                    c.Parameters.Add(new MySqlParameter("@json_resposta", dadosControle.JsonResposta ?? string.Empty));

                    return c.ExecuteNonQuery() > 0;
                }
            }
        }

        public bool CriarControle(string nome)
        {
            // An invalid name returns false without reaching the database.
            if (!NomeTabelaValido(nome)) return false;
            return DBHelper.ExecutaInstrucaoSQL(QueryTabelaControle(nome), false);
        }

        public Controle BuscarControle(string nome, int filial)
        {
            if (!NomeTabelaValido(nome)) return null;
            using (var conn = DBHelper.ConexaoBD(BancoConexao.Gpos))
            {
                // The reader is consumed while conn is still open, so Fill has to run inside this
                // using block.
                var reader = DBHelper.RecuperaReader(QueryBuscaControle(nome, filial), conn);

                // No row for the filial gives null; only the first row is read, which is the only
                // one given the primary key.
                if (!reader.Read()) return null;

                return Fill(reader);
            }
        }

        private Controle Fill(IDataReader reader)
        {
            // A NULL date arrives as DBNull, so the as-cast yields null and MinValue is used;
            // PossuiErro is true for any non-zero value.
            return new Controle()
            {
                DataUltimaExportacao = reader["data_ultima_exportacao"] as DateTime? ?? DateTime.MinValue,
                Filial = (int)reader["filial"],
                JsonEnvio = reader["json_envio"].ToString(),
                JsonResposta = reader["json_resposta"].ToString(),
                PossuiErro = Convert.ToBoolean(reader["possui_erro"])
            };
        }

        /// <summary>
        /// Runs the action until one call returns without throwing and returns its result.
        /// primeiroCatchAction is called only for the first exception. When every call throws, the
        /// last exception is rethrown if estouraErroMaxTentativas is true, and false is returned
        /// otherwise. A maxTentativas of zero or less runs nothing and returns false.
        /// </summary>
        public bool Tentativas(int maxTentativas, Func<bool> action, Action<Exception> primeiroCatchAction, bool estouraErroMaxTentativas = true)
        {
            var falhas = 0;
            while (falhas < maxTentativas)
            {
                try
                {
                    // Any returned value, false included, ends the retries; only an exception
                    // leads to another attempt.
                    return action();
                }
                catch (Exception ex)
                {
                    if (falhas == 0)
                    {
                        primeiroCatchAction?.Invoke(ex);
                    }
                    // With maxTentativas 3, the first two failures just count up; the third has
                    // falhas + 1 = 3 and rethrows, or, if estouraErroMaxTentativas is false,
                    // falhas reaches 3, the loop ends and false is returned.
                    if (falhas + 1 >= maxTentativas && estouraErroMaxTentativas)
                    {
                        throw;
                    }

                    falhas++;
                }
            }

            return false;
        }

        public DateTime? BuscarDataUlitimaExportacaoControle(string nome, int filial)
        {
            try
            {
                if (!NomeTabelaValido(nome)) return null;
                var query = $"select data_ultima_exportacao from {nome} where filial = {filial}";
                using (var conn = DBHelper.ConexaoBD(BancoConexao.Gpos))
                using (var cmd = conn.CreateCommand())
                {
                    cmd.CommandText = query;
                    // ExecuteScalar returns only the first column of the first row.
                    var result = cmd.ExecuteScalar();
                    // A missing row yields null and a NULL column yields DBNull; both become null.
                    return (result == null || result == DBNull.Value) ? (DateTime?)null : (DateTime?)result;
                }
            }
            catch (Exception)
            {
                // Any failure, including a connection error, is reported as null, just like an
                // absent row.
                return null;
            }
        }
    }
}
