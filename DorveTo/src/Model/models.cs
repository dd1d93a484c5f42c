/*
 * Maps two database tables onto BaseModel subclasses. Each constructor sets the table name, key
 * column and auto-increment flag on the base. Fornecedor looks up a supplier's code from a CNPJ
 * with a direct SQL query. LogErro takes a batch of error records, copies each one's properties
 * into its campos list and saves it. Records that fail to save are logged and left out of the
 * returned list.
 */
using System;
using System.Collections.Generic;
using System.Data;
using EvneNex.Model;
using System.Runtime.Serialization;
using System.Reflection;
using EvneNex.DB;
using EvneNex;

namespace DorveTo.Model
{
    public class Fornecedor : BaseModel
    {
        public Fornecedor()
        {
            NomeCampoId = "cg2_cod";
            // The cg2_cod key is flagged as not auto-incremented, unlike LogErro below.
            IdAutoIncrement = false;
            NomeTabela = "cg2";
        }

        public static long RecuperaCodigoPeloCnpj(string cnpj)
        {
            try
            {
                // Single quotes in the CNPJ are doubled before it goes into the SQL literal, so
                // 12'34 becomes 12''34.
                var sql = string.Format("select cg2_cod from cg2 where cg2_cgc = '{0}'", cnpj?.Replace("'", "''"));

                using (IDbConnection cn = DBHelper.ConexaoBD())
                {
                    using (IDataReader dr = DBHelper.RecuperaReader(sql, cn, -1,
                        CommandBehavior.Default))
                    {
                        // Only the first matching row is read, and its int column is widened to
                        // long. No match returns 0.
                        if (dr.Read())
                            return dr.GetInt32(0);

                        return 0;
                    }
                }
            }
            catch (Exception ex)
            {
                // The error is logged with this method's identity and then rethrown unchanged, so
                // callers still receive it.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }
    }

    public class LogErro : BaseModel
    {
        [DataMember(Name = "idPDV")]
        public long idPDV { get; set; }
        [DataMember(Name = "numero")]
        public string numero { get; set; }
        [DataMember(Name = "descricao")]
        public string descricao { get; set; }
        [DataMember(Name = "linha")]
        public int linha { get; set; }
        [DataMember(Name = "modulo")]
        public string modulo { get; set; }
        [DataMember(Name = "rotina")]
        public string rotina { get; set; }
        [DataMember(Name = "usuario")]
        public int usuario { get; set; }
        [DataMember(Name = "data")]
        public string data { get; set; }
        [DataMember(Name = "hora")]
        public string hora { get; set; }
        [DataMember(Name = "nomecomputador")]
        public string nomecomputador { get; set; }
        [DataMember(Name = "versao")]
        public string versao { get; set; }
        [DataMember(Name = "obs")]
        public string obs { get; set; }

        public LogErro()
        {
            NomeTabela = "logerro";
            NomeCampoId = "codigo";
            IdAutoIncrement = true;
        }

        public static List<LogErro> LogErroAdd(List<LogErro> lstErros = null)
        {
            List<LogErro> lstRetorno = new List<LogErro>();

            try
            {
                // A null list makes this foreach throw, and the outer catch then returns the empty
                // list.
                foreach (LogErro logerro in lstErros)
                {
                    // Every property except idPDV is copied into campos with its type name before
                    // Salvar runs.
                    logerro.campos.Add(new Campo("numero", logerro.numero, "String"));
                    logerro.campos.Add(new Campo("descricao", logerro.descricao, "String"));
                    logerro.campos.Add(new Campo("linha", logerro.linha, "Integer"));
                    logerro.campos.Add(new Campo("modulo", logerro.modulo, "String"));
                    logerro.campos.Add(new Campo("rotina", logerro.rotina, "String"));
                    logerro.campos.Add(new Campo("usuario", logerro.usuario, "Integer"));
                    // Only the date is reformatted, through Formata_Data in "DS" mode. The time is
                    // stored as given.
                    logerro.campos.Add(new Campo("data", clsGeral.Formata_Data(logerro.data, "DS"), "String"));
                    logerro.campos.Add(new Campo("hora", logerro.hora, "String"));
                    logerro.campos.Add(new Campo("nomecomputador", logerro.nomecomputador, "String"));
                    logerro.campos.Add(new Campo("versao", logerro.versao, "String"));
                    logerro.campos.Add(new Campo("obs", logerro.obs, "String"));

                    // A record joins the result only after Salvar returns. On failure it is logged
                    // and the loop goes on to the next record.
                    try
                    {
                        logerro.Salvar();
                        lstRetorno.Add(logerro);
                    }
                    catch (Exception ex)
                    {
                        Util.CriarLog("ERRO: " + ex.Message, "LogErro", "LogErroAdd");
                    }
                }

                return lstRetorno;
            }
            catch (Exception)
            {
                // Any other failure returns the records saved before it.
                return lstRetorno;
            }
        }
    }
}
