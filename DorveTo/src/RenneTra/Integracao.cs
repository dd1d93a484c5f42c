using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Text;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;

namespace DorveTo.RenneTra
{
    /// <summary>
    /// Each property mirrors one column, and the DataMember names match the column names used both
    /// in campos and in the reader.
    /// </summary>
    public class Integracao : BaseModel
    {

        public Integracao()
        {
            // These base-class settings name the table and its key column, and every instance gets
            // the same values, including the ones built for each row read.
            this.NomeTabela = "integracao";
            this.NomeCampoId = "id";
            this.IdAutoIncrement = true;
        }

        [DataMember(Name = "ID")]
        public long ID { get; set; }

        [DataMember(Name = "HABILITADO")]
        public int HABILITADO { get; set; }

        [DataMember(Name = "FILIAL")]
        public int FILIAL { get; set; }

        [DataMember(Name = "NOME_INTEGRACAO")]
        public string NOME_INTEGRACAO { get; set; }

        [DataMember(Name = "USERNAME")]
        public string USERNAME { get; set; }

        [DataMember(Name = "PWD")]
        public string PWD { get; set; }

        [DataMember(Name = "TOKEN")]
        public string TOKEN { get; set; }

        [DataMember(Name = "OBSERVACAO")]
        public string OBSERVACAO { get; set; }

        [DataMember(Name = "base_url")]
        public string base_url { get; set; }

        [DataMember(Name = "alias")]
        public string alias { get; set; }

        [DataMember(Name = "cnpjMatriz")]
        public string cnpjMatriz { get; set; }

        [DataMember(Name = "client_id")]
        public string client_id { get; set; }

        [DataMember(Name = "client_secret")]
        public string client_secret { get; set; }


        /// <summary>
        /// Every column is listed, so null strings and zero integers are passed to Salvar as they
        /// are, and BReplace goes straight to Salvar. It returns true once Salvar finishes. On any
        /// exception it logs the message and rethrows, so callers never see false.
        /// </summary>
        public bool Gravar(bool BReplace = false)
        {
            try
            {

                // campos is reused across calls on the same instance, and clearing it keeps
                // columns from an earlier save out of this one.
                this.campos.Clear();
                this.campos.Add(new Campo("ID", this.ID, "Integer"));
                this.campos.Add(new Campo("HABILITADO", this.HABILITADO, "Integer"));
                this.campos.Add(new Campo("FILIAL", this.FILIAL, "Integer"));
                this.campos.Add(new Campo("NOME_INTEGRACAO", this.NOME_INTEGRACAO, "String"));
                this.campos.Add(new Campo("USERNAME", this.USERNAME, "String"));
                this.campos.Add(new Campo("PWD", this.PWD, "String"));
                this.campos.Add(new Campo("TOKEN", this.TOKEN, "String"));
                this.campos.Add(new Campo("OBSERVACAO", this.OBSERVACAO, "String"));
                this.campos.Add(new Campo("base_url", this.base_url, "String"));
                this.campos.Add(new Campo("alias", this.alias, "String"));
                this.campos.Add(new Campo("cnpjMatriz", this.cnpjMatriz, "String"));
                this.campos.Add(new Campo("client_id", this.client_id, "String"));
                this.campos.Add(new Campo("client_secret", this.client_secret, "String"));
                this.Salvar(this, BReplace);
                return true;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message, "Integracao", "Gravar");
                throw;
            }
        }

        /// <summary>
        /// Values come from this instance, while WsArqs and Condicao are handed to Salvar. The
        /// result is true only when Salvar returns a positive number. Any exception is logged and
        /// turned into false instead of being rethrown.
        /// </summary>
        public bool AtualizarAtributos(Integracao WsArqs, string Condicao)
        {
            try
            {
                this.campos.Clear();
                // ID is sent only when it is positive, so an instance with ID 0 leaves the key
                // column out of the list.
                if (this.ID > 0)
                {
                    this.campos.Add(new Campo("ID", this.ID, "Integer"));
                }

                // HABILITADO and FILIAL are always sent, so an instance that never set them writes
                // 0 to both.
                this.campos.Add(new Campo("HABILITADO", this.HABILITADO, "Integer"));

                this.campos.Add(new Campo("FILIAL", this.FILIAL, "Integer"));

                // For these three text columns only null is skipped, and an empty string is still
                // sent.
                if (this.NOME_INTEGRACAO != null)
                {
                    this.campos.Add(new Campo("NOME_INTEGRACAO", this.NOME_INTEGRACAO, "String"));
                }

                if (this.USERNAME != null)
                {
                    this.campos.Add(new Campo("USERNAME", this.USERNAME, "String"));
                }
                if (this.PWD != null)
                {
                    this.campos.Add(new Campo("PWD", this.PWD, "String"));
                }
                // From here on, a null value or an empty string leaves the column unchanged.
                if (!string.IsNullOrEmpty(this.TOKEN))
                {
                    this.campos.Add(new Campo("TOKEN", this.TOKEN, "String"));
                }
                if (!string.IsNullOrEmpty(this.OBSERVACAO))
                {
                    this.campos.Add(new Campo("OBSERVACAO", this.OBSERVACAO, "String"));
                }
                if (!string.IsNullOrEmpty(this.base_url))
                {
                    this.campos.Add(new Campo("base_url", this.base_url, "String"));
                }

                if (!string.IsNullOrEmpty(this.alias))
                {
                    this.campos.Add(new Campo("alias", this.alias, "String"));
                }

                if (!string.IsNullOrEmpty(this.cnpjMatriz))
                {
                    this.campos.Add(new Campo("cnpjMatriz", this.cnpjMatriz, "String"));
                }

                if (!string.IsNullOrEmpty(this.client_id))
                {
                    this.campos.Add(new Campo("client_id", this.client_id, "String"));
                }

                if (!string.IsNullOrEmpty(this.client_secret))
                {
                    this.campos.Add(new Campo("client_secret", this.client_secret, "String"));
                }

                return this.Salvar(WsArqs, Condicao, true, false) > 0;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message, "Integracao", "AtualizarAtributos");
                return false;
            }
        }

        /// <summary>
        /// Single quotes in the name are doubled to keep it inside the SQL string literal, and a
        /// null name is compared as an empty string. Filial is an int, so it is appended as digits.
        /// It returns the first matching row, or null when no row matches or the lookup fails.
        /// </summary>
        public static Integracao LocalizarPorNome(string Nome_integracao, int Filial)
        {
            try
            {
                string nomeSeguro = (Nome_integracao ?? "").Replace("'", "''");
                string srrQuery = "select * from integracao where nome_integracao = '" + nomeSeguro + "' and filial = " + Filial;
                List<Integracao> Lstintegracoes = LocalizarPorQuery(srrQuery);
                return Lstintegracoes.FirstOrDefault();
            }
            catch (Exception ex)
            {
                return null;
            }
        }

        public static List<Integracao> Todos(int limit = 0)
        {
            try
            {
                string srrQuery = "select * from integracao ";
                if (limit > 0)
                {
                    srrQuery += " limit " + limit;
                }
                return LocalizarPorQuery(srrQuery);
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message, "Integracao", "Todos");
                return null;
            }
        }

        /// <summary>
        /// Opens a Retaguarda connection and a reader for the query and disposes both when done. A
        /// connection or query failure is logged and yields an empty list. A failure while building
        /// rows yields null instead, because ConstruirWsLinearArqs returns null and that value is
        /// passed on.
        /// </summary>
        public static List<Integracao> LocalizarPorQuery(string query)
        {
            List<Integracao> Lst = new List<Integracao>();
            try
            {
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.Retaguarda))
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(query, conexao, -1, CommandBehavior.Default))
                    {
                        Lst = ConstruirWsLinearArqs(reader);
                    }
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod(), null);
                Util.CriarLog("Erro: " + ex.Message, "Integracao / " + ex.StackTrace, "LocalizarPorQuery");
            }
            return Lst;
        }

        /// <summary>
        /// Resolves the ordinal by name on each call, so the lookup repeats for every text column
        /// of every row.
        /// </summary>
        private static string LerTexto(IDataReader reader, string coluna)
        {
            int i = reader.GetOrdinal(coluna);
            return reader.IsDBNull(i) ? null : reader.GetString(i);
        }

        /// <summary>
        /// Every listed column must exist. Integer columns must be non-null, because GetInt32
        /// throws on DBNull; a NULL text column is read as null. One bad row makes the whole
        /// result null, not a partial list.
        /// </summary>
        private static List<Integracao> ConstruirWsLinearArqs(IDataReader reader)
        {
            List<Integracao> Lst = new List<Integracao>();
            try
            {
                while (reader.Read())
                {
                    Integracao integracao = new Integracao();
                    integracao.ID = reader.GetInt32(reader.GetOrdinal("ID"));
                    integracao.HABILITADO = reader.GetInt32(reader.GetOrdinal("HABILITADO"));
                    integracao.FILIAL = reader.GetInt32(reader.GetOrdinal("FILIAL"));
                    integracao.NOME_INTEGRACAO = LerTexto(reader, "NOME_INTEGRACAO");
                    integracao.USERNAME = LerTexto(reader, "USERNAME");
                    integracao.PWD = LerTexto(reader, "PWD");
                    integracao.TOKEN = LerTexto(reader, "TOKEN");
                    integracao.OBSERVACAO = LerTexto(reader, "OBSERVACAO");
                    integracao.base_url = LerTexto(reader, "base_url");
                    integracao.alias = LerTexto(reader, "alias");
                    integracao.cnpjMatriz = LerTexto(reader, "cnpjMatriz");
                    integracao.client_id = LerTexto(reader, "client_id");
                    integracao.client_secret = LerTexto(reader, "client_secret");
                    integracao.AlimentaValoresCorrentes(reader);
                    Lst.Add(integracao);
                }
                // An empty result set gives an empty list, not null.
                return Lst;
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod(), null);
                Util.CriarLog("Erro: " + ex.Message, "Integracao", "ConstruirWsLinearArqs");
                return null;
            }
        }
    }
}
