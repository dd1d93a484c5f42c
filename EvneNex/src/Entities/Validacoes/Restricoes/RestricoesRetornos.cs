/*
 * Maps rows of the wslinear_restricoes_retornos table, keyed by block code, to objects and saves
 * them back. Every lookup goes through LocalizarPorQuery, which opens a connection and lets
 * ConstruirRestricoesRetornos build one object per row. Gravar adds the four columns to the base
 * field list and saves keyed on cod_block. CodeIsBlock reports whether a code has a row with a
 * positive code. The class also implements IEnumerable, but enumerating it yields nothing.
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
    public class RestricoesRetornos : BaseModel, IEnumerable<RestricoesRetornos>
    {
        [DataMember(Name = "cod_block")]
        public int CodeBlock { get; set; }

        [DataMember(Name = "desc_block")]
        public string DescriptionBlock { get; set; }

        [DataMember(Name = "bloqueio")]
        public TipoBloqueioEnum Block { get; set; }
        [DataMember(Name = "dias_aviso")]
        public int DaysWarning { get; set; }

        /// <summary>
        /// Points the base model at this table with cod_block as its key, not auto-incremented.
        /// </summary>
        public RestricoesRetornos()
        {
            this.NomeTabela = "wslinear_restricoes_retornos";
            this.NomeCampoId = "cod_block";
            this.IdAutoIncrement = false;
        }

        /// <summary>
        /// A limit above zero adds a LIMIT clause, and zero returns all rows. Any exception returns
        /// null.
        /// </summary>
        public static List<RestricoesRetornos> Todos(int limit = 0)
        {
            try
            {
                var filter = "select cod_block, desc_block, bloqueio, dias_aviso from wslinear_restricoes_retornos";
                if (limit > 0)
                    filter = string.Concat(filter, " limit ", limit.ToString());

                return RestricoesRetornos.LocalizarPorQuery(filter);
            }
            catch (Exception)
            {
                return null;
            }
            
        }

        /// <summary>
        /// Returns the first row for the code, or null when there is none or the query throws.
        /// </summary>
        public static RestricoesRetornos LocalizarPorCodigo(int codigo)
        {
            try
            {
                return LocalizarPorQuery($"select cod_block, desc_block, bloqueio, dias_aviso from wslinear_restricoes_retornos where cod_block = {codigo}")?.FirstOrDefault();
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Errors are logged here and then rethrown, so the callers' catch blocks still see them.
        /// </summary>
        public static List<RestricoesRetornos> LocalizarPorQuery(string query)
        {
            List<RestricoesRetornos> vRestricoes = new List<RestricoesRetornos>();

            try
            {
                using (IDbConnection DB_con = DBHelper.ConexaoBD(BancoConexao.velrivel))
                using (IDataReader reader = DBHelper.RecuperaReader(query, DB_con))
                {
                    vRestricoes = ConstruirRestricoesRetornos(reader);
                }

            }
            catch (Exception exc)
            {
                DBHelper.TrataErroLog(exc, MethodBase.GetCurrentMethod());
                throw;
            }

            return vRestricoes;
        }

        /// <summary>
        /// All four columns are added to the base field list on every call, then Salvar runs with a
        /// where clause on cod_block. A positive count means success. Failures are logged both
        /// through DBHelper and to the Util log, and give false.
        /// </summary>
        public bool Gravar()
        {
            try
            {
                campos.Add(new Campo("cod_block", this.CodeBlock, "Integer"));
                campos.Add(new Campo("desc_block", this.DescriptionBlock, "String"));
                campos.Add(new Campo("bloqueio", (int)this.Block, "Integer"));
                campos.Add(new Campo("dias_aviso", this.DaysWarning, "Integer"));

                return (this.Salvar(this, "cod_block = " + this.CodeBlock) > 0);
            }
            catch(Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                Util.CriarLog("Falha ao gravar: " + ex.Message + "/ " + ex.StackTrace, "RestricoesRetornos", "Gravar");
                return false;
            }
        }
        /// <summary>
        /// Since the lookup is by cod_block, the result is true only for a code above zero that has
        /// a row. For example, 7 with a row gives true, while 0, a missing row or an error gives
        /// false.
        /// </summary>
        public static bool CodeIsBlock(int codigo)
        {
            try
            {
                var fRestricoesRetornos = LocalizarPorCodigo(codigo);

                return fRestricoesRetornos == null ? false : fRestricoesRetornos.CodeBlock > 0;
            }
            catch(Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                return false;
            }

        }

        /// <summary>
        /// Builds one object per row, reading bloqueio as a 16-bit integer before the enum cast. A
        /// failed read is logged and ends the loop, returning only the rows read so far.
        /// </summary>
        private static List<RestricoesRetornos> ConstruirRestricoesRetornos(IDataReader reader)
        {
            var vRespRestricoes = new List<RestricoesRetornos>();
            try
            {
                while (reader.Read())
                {
                    var _ret = new RestricoesRetornos();
                    _ret.CodeBlock = reader.GetInt32(reader.GetOrdinal("cod_block"));
                    _ret.DescriptionBlock = reader.GetString(reader.GetOrdinal("desc_block"));
                    _ret.Block = (TipoBloqueioEnum)reader.GetInt16(reader.GetOrdinal("bloqueio"));
                    _ret.DaysWarning = reader.GetInt32(reader.GetOrdinal("dias_aviso"));

                    _ret.AlimentaValoresCorrentes(reader);
                    vRespRestricoes.Add(_ret);
                }
            }
            catch(Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
            }

            return vRespRestricoes;
        }

        /// <summary>
        /// Every instance enumerates as an empty sequence, whatever its fields hold.
        /// </summary>
        public IEnumerator<RestricoesRetornos> GetEnumerator()
        {
            return Enumerable.Empty<RestricoesRetornos>().GetEnumerator();
        }

        /// <summary>
        /// The non-generic enumerator forwards to the generic one, so it is empty as well.
        /// </summary>
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
