/*
 * Maps rows of the wslinear_restricoes table, one per company, to objects and saves them back.
 * Every static lookup builds a select and passes it to LocalizarPorQuery, which opens a connection
 * and lets ConstruirRestricoes turn each row into an object. Gravar saves through the base model's
 * Salvar with a where clause on empresa. EmpresaIsBlock turns a lookup into a yes or no. The
 * public wrappers turn errors into null or false, while LocalizarPorQuery itself lets them
 * through.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using DorveTo.Model.Validacoes.Restricoes;
using EvneNex.DB;
using EvneNex.Model;

namespace EvneNex.Entities.Validacoes.Restricoes
{
    public class Restricoes : BaseModel
    {
        [DataMember(Name = "empresa")]
        public int Empresa { get; set; }

        [DataMember(Name = "cod_block")]
        public int CodeBlock { get; set; }

        [DataMember(Name = "desc_block")]
        public string DescriptionBlock { get; set; }

        [DataMember(Name = "datahora")]
        public DateTime DataHora { get; set; }
        [DataMember(Name = "bloqueio")]
        public TipoBloqueioEnum Block { get; set; }
        [DataMember(Name = "dias_aviso")]
        public int DaysWarning { get; set; }

        /// <summary>
        /// Points the base model at this table and its empresa key column, with the key not
        /// auto-incremented.
        /// </summary>
        public Restricoes()
        {
            this.NomeTabela = "wslinear_restricoes";
            this.NomeCampoId = "empresa";
            this.IdAutoIncrement = false;
        }

        /// <summary>
        /// A positive limit appends a LIMIT clause; for example, 50 ends the query with " limit
        /// 50". Zero or a negative limit returns every row. Any failure returns null rather than an
        /// empty list.
        /// </summary>
        public static List<Restricoes> Todos(int limit = 0)
        {
            try
            {
                var filter = "select empresa, cod_block, desc_block, datahora, bloqueio, dias_aviso from wslinear_restricoes";
                if (limit > 0)
                    filter = string.Concat(filter, " limit ", limit.ToString());

                return Restricoes.LocalizarPorQuery(filter);
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Takes the first matching row. It returns null when no company matches or when the query
        /// throws.
        /// </summary>
        public static Restricoes LocalizarPorCodigo(long codigoEmpresa_)
        {
            try
            {
                return LocalizarPorQuery($"select empresa, cod_block, desc_block, datahora, bloqueio, dias_aviso from wslinear_restricoes where empresa = {codigoEmpresa_}")?.FirstOrDefault();
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// The connection and reader are disposed once the rows are built. Errors while opening the
        /// connection or running the query reach the caller.
        /// </summary>
        public static List<Restricoes> LocalizarPorQuery(string query)
        {
            List<Restricoes> vRestricoes = new List<Restricoes>();

            try
            {
                using (IDbConnection DB_con = DBHelper.ConexaoBD(BancoConexao.velrivel))
                using (IDataReader reader = DBHelper.RecuperaReader(query, DB_con))
                {
                    vRestricoes = ConstruirRestricoes(reader);
                }
            }
            catch (Exception)
            {
                throw;
            }

            return vRestricoes;
        }

        /// <summary>
        /// The base field list is filled only when it has no entries, so a second call reuses the
        /// fields already added. Salvar is then keyed on empresa, and success means it reported a
        /// count above zero. Failures are logged and give false.
        /// </summary>
        public bool Gravar()
        {
            try
            {
                if (campos == null || campos.Count == 0)
                {
                    campos.Add(new Campo("empresa", this.Empresa, "Integer"));
                    campos.Add(new Campo("cod_block", this.CodeBlock, "Integer"));
                    campos.Add(new Campo("desc_block", this.DescriptionBlock, "String"));
                    campos.Add(new Campo("datahora", this.DataHora, "DateTime"));
                    campos.Add(new Campo("bloqueio", (int)this.Block, "Integer"));
                    campos.Add(new Campo("dias_aviso", this.DaysWarning, "Integer"));
                }

                return (this.Salvar(this, "empresa = " + this.Empresa.ToString(), false, true) > 0);
            }
            catch (Exception ex)
            {
                Util.CriarLog("Falha ao gravar: " + ex.Message + "/ " + ex.StackTrace, "Restricoes", "Gravar");
                return false;
            }
        }

        /// <summary>
        /// The given id is set as the base Id before Excluir runs, so that id decides the row
        /// removed. Errors are logged and give false.
        /// </summary>
        public bool Deletar(int _id)
        {
            try
            {
                this.Id = _id;
                return this.Excluir();
            }
            catch (Exception ex)
            {
                Util.CriarLog("Falha ao deletar: " + ex.Message + "/ " + ex.StackTrace, "Restricoes", "Deletar");
                return false;
            }
        }

        /// <summary>
        /// A company is blocked only when its row exists and cod_block is above zero. For example,
        /// a row with cod_block 3 gives true, while cod_block 0, no row or an error gives false.
        /// </summary>
        public static bool EmpresaIsBlock(int empresa)
        {
            try
            {
                var fRestricoes = LocalizarPorCodigo(empresa);

                return fRestricoes == null ? false : fRestricoes.CodeBlock > 0;
            }
            catch(Exception)
            {
                return false;
            }
        }
        
        /// <summary>
        /// One object is built per row. A NULL datahora leaves DataHora at its default, and
        /// bloqueio is read as a 16-bit integer before the enum cast. If any read fails, the error
        /// is logged and the rows built so far are returned, so the list may be partial.
        /// </summary>
        private static List<Restricoes> ConstruirRestricoes(IDataReader reader)
        {
            var vRespRestricoes = new List<Restricoes>();
            try
            {
                while (reader.Read())
                {
                    var _ret = new Restricoes();
                    _ret.Empresa = reader.GetInt32(reader.GetOrdinal("empresa"));
                    _ret.CodeBlock = reader.GetInt32(reader.GetOrdinal("cod_block"));
                    _ret.DescriptionBlock = reader.GetString(reader.GetOrdinal("desc_block"));
                    if (!reader.IsDBNull(reader.GetOrdinal("datahora")))
                        _ret.DataHora = reader.GetDateTime(reader.GetOrdinal("datahora"));
                    _ret.Block = (TipoBloqueioEnum)reader.GetInt16(reader.GetOrdinal("bloqueio"));
                    _ret.DaysWarning = reader.GetInt32(reader.GetOrdinal("dias_aviso"));

                    // Passes the reader to the base model once the typed fields are set.
                    _ret.AlimentaValoresCorrentes(reader);
                    vRespRestricoes.Add(_ret);
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
            }

            return vRespRestricoes;
        }
    }
}
