using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using EvneNex.DB;
using EvneNex.Model;

namespace DorveTo.Model
{
    public class Erro_Humanizado_NFCe : BaseModel
    {
        /// <summary>
        /// código (rejeição) de retorno da receita federal para a NFC-e
        /// </summary>
        [DataMember(Name = "rejeicao")]
        public int rejeicao { get; set; }
        /// <summary>
        /// Indica se esta rejeição caracteriza uma contigência ou não (1 representa que sim e 0 representa que não e 2:manifestacao)
        /// </summary>
        [DataMember(Name = "contingencia")]
        public int contingencia { get; set; }
        [DataMember(Name = "err_tipo")]
        public int err_tipo { get; set; }
        [DataMember(Name = "err_descricao_view")]
        public string err_descricao_view { get; set; }

        /// <summary>
        /// Sets the table and key metadata for BaseModel; the rejeicao key is supplied, not
        /// generated.
        /// </summary>
        public Erro_Humanizado_NFCe() {
            NomeTabela = "erros_humanizados_tipo_nfce";
            NomeCampoId = "rejeicao";
            IdAutoIncrement = false;
        }

        public static List<Erro_Humanizado_NFCe> Todos(int limit = 0) {
            try {
                string strQuery = "SELECT err.rejeicao, err.contingencia, eh.err_descricao_view, err.err_tipo ";
                strQuery += "FROM erros_humanizados_tipo_nfce err ";
                // The join keeps only descriptions with err_tipo 2, so a code without one still
                // appears with err_descricao_view null; the returned err_tipo comes from the err
                // table.
                strQuery += "LEFT OUTER JOIN erros_humanizados eh ON eh.err_codigo = err.rejeicao AND eh.err_tipo = 2 ";
                // Zero or a negative limit returns every row; a limit of 50 appends " limit 50".
                if (limit > 0)
                    strQuery += " limit " + limit;
                return LocalizarPorQuery(strQuery);
            } catch (Exception) {
                return null;
            }
        }

        public static Erro_Humanizado_NFCe LocalizarPorCodigo(int codigo) {
            try {
                // FirstOrDefault makes an unknown code return null, the same result as a failed
                // query.
                return LocalizarPorQuery("SELECT err.rejeicao, err.contingencia, eh.err_descricao_view, err.err_tipo " + "FROM erros_humanizados_tipo_nfce err " +
                                             "LEFT OUTER JOIN erros_humanizados eh ON eh.err_codigo = err.rejeicao AND eh.err_tipo = 2 " +
                                             "where err.rejeicao = " + codigo)
                                             .FirstOrDefault();
            } catch (Exception) {
                return null;
            }
        }

        public static List<Erro_Humanizado_NFCe> LocalizarPorQuery(string query) {
            var Erros = new List<Erro_Humanizado_NFCe>();
            try {
                using (System.Data.IDbConnection dbConn = DBHelper.ConexaoBD()) {
                    // The using blocks dispose the reader and then the connection only after
                    // ConstruirErros has read every row.
                    using (System.Data.IDataReader reader = DBHelper.RecuperaReader(query, dbConn, -1, CommandBehavior.Default)) {
                        Erros = ConstruirErros(reader);
                    }
                }
            } catch (Exception) {
                throw;
            }
            return Erros;
        }

        private static List<Erro_Humanizado_NFCe> ConstruirErros(IDataReader reader) {
            var Erros = new List<Erro_Humanizado_NFCe>();
            try {
                // Any query passed in must return columns named rejeicao, contingencia,
                // err_descricao_view and err_tipo; only the description may be NULL.
                while (reader.Read()) {
                    var erro = new Erro_Humanizado_NFCe();
                    erro.rejeicao = reader.GetInt32(reader.GetOrdinal("rejeicao"));
                    erro.contingencia = reader.GetInt32(reader.GetOrdinal("contingencia"));
                    erro.err_descricao_view = reader.IsDBNull(reader.GetOrdinal("err_descricao_view")) ? null : reader.GetString(reader.GetOrdinal("err_descricao_view"));
                    erro.err_tipo = reader.GetInt32(reader.GetOrdinal("err_tipo"));
                    erro.AlimentaValoresCorrentes(reader);
                    Erros.Add(erro);
                }
            } catch (Exception ex) {
                // A failing row, such as one with NULL in an integer column, is logged and the
                // rows read before it are still returned, so a short list can hide an error.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
            }
            return Erros;
        }

    }
}
