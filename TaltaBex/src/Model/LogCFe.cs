using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using EvneNex.DB;
using EvneNex.Model;

namespace TaltaBex.Model
{
    /// <summary>
    /// Property names double as column names: the same names are passed to Campo on write and to
    /// GetOrdinal on read, so renaming a column means changing both places.
    /// </summary>
    public class LogCFe : BaseModel
    {
        public string caixa { get; set; }
        public long num_cfe { get; set; }
        public string dt_doc { get; set; }
        public string dt_mov { get; set; }
        public string serie { get; set; }
        public string cod_mod { get; set; }
        public string cod_sit { get; set; }
        public Double vl_cfe { get; set; }
        public Double vl_pis { get; set; }
        public Double vl_cofins { get; set; }
        public string cnpj_cpf { get; set; }
        public string nr_sat { get; set; }
        public string chv_cfe { get; set; }
        public Double vl_desc { get; set; }
        public Double vl_merc { get; set; }
        public Double vl_out_da { get; set; }
        public Double vl_icms { get; set; }
        public Double vl_pis_st { get; set; }
        public Double vl_cofins_st { get; set; }
        public int indpag { get; set; }
        public Double bc_icms { get; set; }
        public string rv { get; set; }
        public Double vl_fcp { get; set; }
        public int nfe_devol { get; set; }
        public Double vl_frete { get; set; }
        public Double bc_IBSCBS { get; set; }
        public Double vl_IBSUF { get; set; }
        public Double vl_IBSMun { get; set; }
        public Double vl_IBS { get; set; }
        public Double vl_CBS { get; set; }
        public Double vl_tot_cfe { get; set; }

        /// <summary>
        /// Full save: every column below is added whatever its value, so zeros, negatives and nulls
        /// are written too, unlike in AtualizarAtributos. BReplace and conexao are passed to Salvar
        /// untouched, a null conexao included. Returns true only when Salvar returns without
        /// throwing.
        /// </summary>
        public bool Gravar(bool BReplace = false, bool ExecutarThrow = false, IDbConnection conexao = null)
        {
            try
            {
                // campos belongs to the instance, so without clearing it the previous call's
                // entries would still be in the list ahead of the new ones.
                campos.Clear();
                campos.Add(new Campo("caixa", this.caixa, "String"));
                // num_cfe is a long but is labelled Integer, as are the int columns indpag and
                // nfe_devol; the Double amounts are labelled Decimal.
                campos.Add(new Campo("num_cfe", this.num_cfe, "Integer"));
                campos.Add(new Campo("dt_doc", this.dt_doc, "String"));
                campos.Add(new Campo("dt_mov", this.dt_mov, "String"));
                campos.Add(new Campo("serie", this.serie, "String"));
                campos.Add(new Campo("cod_mod", this.cod_mod, "String"));
                campos.Add(new Campo("cod_sit", this.cod_sit, "String"));
                campos.Add(new Campo("vl_cfe", this.vl_cfe, "Decimal"));
                campos.Add(new Campo("vl_pis", this.vl_pis, "Decimal"));
                campos.Add(new Campo("vl_cofins", this.vl_cofins, "Decimal"));
                campos.Add(new Campo("cnpj_cpf", this.cnpj_cpf, "String"));
                campos.Add(new Campo("nr_sat", this.nr_sat, "String"));
                campos.Add(new Campo("chv_cfe", this.chv_cfe, "String"));
                campos.Add(new Campo("vl_desc", this.vl_desc, "Decimal"));
                campos.Add(new Campo("vl_merc", this.vl_merc, "Decimal"));
                campos.Add(new Campo("vl_out_da", this.vl_out_da, "Decimal"));
                campos.Add(new Campo("vl_icms", this.vl_icms, "Decimal"));
                campos.Add(new Campo("vl_pis_st", this.vl_pis_st, "Decimal"));
                campos.Add(new Campo("vl_cofins_st", this.vl_cofins_st, "Decimal"));
                campos.Add(new Campo("indpag", this.indpag, "Integer"));
                campos.Add(new Campo("bc_icms", this.bc_icms, "Decimal"));
                campos.Add(new Campo("rv", this.rv, "String"));
                campos.Add(new Campo("nfe_devol", this.nfe_devol, "Integer"));
                campos.Add(new Campo("vl_frete", this.vl_frete, "Decimal"));
                campos.Add(new Campo("bc_IBSCBS", bc_IBSCBS, "Decimal"));
                campos.Add(new Campo("vl_IBSUF", vl_IBSUF, "Decimal"));
                campos.Add(new Campo("vl_IBSMun", vl_IBSMun, "Decimal"));
                campos.Add(new Campo("vl_IBS", vl_IBS, "Decimal"));
                campos.Add(new Campo("vl_CBS", vl_CBS, "Decimal"));
                campos.Add(new Campo("vl_tot_cfe", vl_tot_cfe, "Decimal"));

                Salvar(this, BReplace, conexao);
                return true;
            }
            catch (Exception ex)
            {
                // The error is logged first in both branches; with ExecutarThrow set, the bare
                // throw rethrows the same exception with its stack trace, otherwise the caller
                // only sees false.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                if (ExecutarThrow)
                    throw;
                return false;
            }
        }
        /// <summary>
        /// Partial update: only properties of this instance that look set are sent, strings when
        /// not null and numbers when above zero, so a value can't be set to zero or null through
        /// this method. For example vl_desc 0 is left out and vl_desc 1.5 is sent. The values come
        /// from this instance, while the logCFe argument and Condicao are passed to Salvar along
        /// with true.
        /// </summary>
        public bool AtualizarAtributos(LogCFe logCFe, string Condicao)
        {
            try
            {
                campos.Clear();
                if (this.caixa != null)
                    campos.Add(new EvneNex.Model.Campo("caixa", this.caixa, "String"));
                // Negative numbers are skipped the same way as zero, since each numeric test is
                // strictly greater than zero.
                if (this.num_cfe > 0)
                    campos.Add(new EvneNex.Model.Campo("num_cfe", this.num_cfe, "Integer"));
                if (this.dt_doc != null)
                    campos.Add(new EvneNex.Model.Campo("dt_doc", this.dt_doc, "String"));
                if (this.dt_mov != null)
                    campos.Add(new EvneNex.Model.Campo("dt_mov", this.dt_mov, "String"));
                if (this.serie != null)
                    campos.Add(new EvneNex.Model.Campo("serie", this.serie, "String"));
                if (this.cod_mod != null)
                    campos.Add(new EvneNex.Model.Campo("cod_mod", this.cod_mod, "String"));
                if (this.cod_sit != null)
                    campos.Add(new EvneNex.Model.Campo("cod_sit", this.cod_sit, "String"));
                if (this.vl_cfe > 0)
                    campos.Add(new EvneNex.Model.Campo("vl_cfe", this.vl_cfe, "Decimal"));
                if (this.vl_pis > 0)
                    campos.Add(new EvneNex.Model.Campo("vl_pis", this.vl_pis, "Decimal"));
                if (this.vl_cofins > 0)
                    campos.Add(new EvneNex.Model.Campo("vl_cofins", this.vl_cofins, "Decimal"));
                if (this.cnpj_cpf != null)
                    campos.Add(new EvneNex.Model.Campo("cnpj_cpf", this.cnpj_cpf, "String"));
                if (this.nr_sat != null)
                    campos.Add(new EvneNex.Model.Campo("nr_sat", this.nr_sat, "String"));
                if (this.chv_cfe != null)
                    campos.Add(new EvneNex.Model.Campo("chv_cfe", this.chv_cfe, "String"));
                if (this.vl_desc > 0)
                    campos.Add(new EvneNex.Model.Campo("vl_desc", this.vl_desc, "Decimal"));
                if (this.vl_merc > 0)
                    campos.Add(new EvneNex.Model.Campo("vl_merc", this.vl_merc, "Decimal"));
                if (this.vl_out_da > 0)
                    campos.Add(new EvneNex.Model.Campo("vl_out_da", this.vl_out_da, "Decimal"));
                if (this.vl_icms > 0)
                    campos.Add(new EvneNex.Model.Campo("vl_icms", this.vl_icms, "Decimal"));
                if (this.vl_pis_st > 0)
                    campos.Add(new EvneNex.Model.Campo("vl_pis_st", this.vl_pis_st, "Decimal"));
                if (this.vl_cofins_st > 0)
                    campos.Add(new EvneNex.Model.Campo("vl_cofins_st", this.vl_cofins_st, "Decimal"));
                if (this.indpag > 0)
                    campos.Add(new EvneNex.Model.Campo("indpag", this.indpag, "Integer"));
                if (this.bc_icms > 0)
                    campos.Add(new EvneNex.Model.Campo("bc_icms", this.bc_icms, "Decimal"));
                if (this.rv != null)
                    campos.Add(new EvneNex.Model.Campo("rv", this.rv, "String"));
                if (this.nfe_devol > 0)
                    campos.Add(new EvneNex.Model.Campo("nfe_devol", this.nfe_devol, "Integer"));
                if (this.vl_frete > 0)
                    campos.Add(new EvneNex.Model.Campo("vl_frete", this.vl_frete, "Decimal"));
                if (bc_IBSCBS > 0)
                    campos.Add(new EvneNex.Model.Campo("bc_IBSCBS", this.bc_IBSCBS, "Decimal"));
                if (vl_IBSUF > 0)
                    campos.Add(new EvneNex.Model.Campo("vl_IBSUF", this.vl_IBSUF, "Decimal"));
                if (vl_IBSMun > 0)
                    campos.Add(new EvneNex.Model.Campo("vl_IBSMun", this.vl_IBSMun, "Decimal"));
                if (vl_IBS > 0)
                    campos.Add(new EvneNex.Model.Campo("vl_IBS", this.vl_IBS, "Decimal"));
                if (vl_CBS > 0)
                    campos.Add(new EvneNex.Model.Campo("vl_CBS", this.vl_CBS, "Decimal"));
                if (vl_tot_cfe > 0)
                    campos.Add(new EvneNex.Model.Campo("vl_tot_cfe", this.vl_tot_cfe, "Decimal"));

                // Success means Salvar's integer result is above zero, so a result of 0 gives
                // false even without an exception; exceptions are logged and also give false, with
                // no option to rethrow.
                return Salvar(logCFe, Condicao, true) > 0;
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                return false;
            }
        }

        /// <summary>
        /// Reads rows of wsLinear_arqs, optionally capped. With limit 50 the command becomes
        /// "select * from wsLinear_arqs  limit 50"; with 0 or a negative limit no limit clause is
        /// added and all rows are read.
        /// </summary>
        public static List<LogCFe> Todos(int limit = 0)
        {
            try
            {
                string comando = "select * from wsLinear_arqs ";
                if (limit > 0)
                    comando += " " + "limit " + limit.ToString();

                return LocalizarPorQuery(comando);
            }
            catch (Exception ex)
            {
                // A caught exception gives null here, whereas LocalizarPorQuery gives an empty or
                // partial list on its own errors, so callers may see either.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                return null;
            }
        }

        /// <summary>
        /// Runs the query text as given on a new SQLite connection and returns the rows as LogCFe
        /// objects. The list starts empty, so a failed connection or query returns an empty list
        /// rather than null; the using blocks dispose reader and connection before returning.
        /// </summary>
        public static List<LogCFe> LocalizarPorQuery(string query)
        {
            List<LogCFe> listaLogCFe = new List<LogCFe>();

            try
            {
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.SqLite))
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(query, conexao))
                    {
                        // ConstruirLogCFe must finish reading here, while the reader and its
                        // connection are still open.
                        listaLogCFe = ConstruirLogCFe(reader);
                    }
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
            }
            return listaLogCFe;
        }
        /// <summary>
        /// Builds one LogCFe per row, looking each column up by name, so column order in the select
        /// doesn't matter but every named column must be present. The try wraps the whole loop: a
        /// row that throws, for example on a missing column or a typed getter meeting a null or
        /// mismatched value, stops reading, is not added, and the rows already built are returned.
        /// </summary>
        private static List<LogCFe> ConstruirLogCFe(IDataReader reader)
        {
            List<LogCFe> lista = new List<LogCFe>();
            try
            {
                while (reader.Read())
                {
                    LogCFe item = new LogCFe();
                    item.caixa = reader.GetString(reader.GetOrdinal("caixa"));
                    item.num_cfe = reader.GetInt64(reader.GetOrdinal("num_cfe"));
                    item.dt_doc = reader.GetString(reader.GetOrdinal("dt_doc"));
                    item.dt_mov = reader.GetString(reader.GetOrdinal("dt_mov"));
                    item.serie = reader.GetString(reader.GetOrdinal("serie"));
                    item.cod_mod = reader.GetString(reader.GetOrdinal("cod_mod"));
                    item.cod_sit = reader.GetString(reader.GetOrdinal("cod_sit"));
                    item.vl_cfe = reader.GetDouble(reader.GetOrdinal("vl_cfe"));
                    item.vl_pis = reader.GetDouble(reader.GetOrdinal("vl_pis"));
                    item.vl_cofins = reader.GetDouble(reader.GetOrdinal("vl_cofins"));
                    item.cnpj_cpf = reader.GetString(reader.GetOrdinal("cnpj_cpf"));
                    item.nr_sat = reader.GetString(reader.GetOrdinal("nr_sat"));
                    item.chv_cfe = reader.GetString(reader.GetOrdinal("chv_cfe"));
                    item.vl_desc = reader.GetDouble(reader.GetOrdinal("vl_desc"));
                    item.vl_merc = reader.GetDouble(reader.GetOrdinal("vl_merc"));
                    item.vl_out_da = reader.GetDouble(reader.GetOrdinal("vl_out_da"));
                    item.vl_icms = reader.GetDouble(reader.GetOrdinal("vl_icms"));
                    item.vl_pis_st = reader.GetDouble(reader.GetOrdinal("vl_pis_st"));
                    item.vl_cofins_st = reader.GetDouble(reader.GetOrdinal("vl_cofins_st"));
                    // indpag and nfe_devol are read as 16-bit integers and widened to int.
                    item.indpag = reader.GetInt16(reader.GetOrdinal("indpag"));
                    item.bc_icms = reader.GetDouble(reader.GetOrdinal("bc_icms"));
                    item.rv = reader.GetString(reader.GetOrdinal("rv"));
                    item.nfe_devol = reader.GetInt16(reader.GetOrdinal("nfe_devol"));
                    item.vl_frete = reader.GetDouble(reader.GetOrdinal("vl_frete"));
                    item.bc_IBSCBS = Convert.ToDouble(reader.GetValue(reader.GetOrdinal("bc_IBSCBS")));
                    item.vl_IBSUF = Convert.ToDouble(reader.GetValue(reader.GetOrdinal("vl_IBSUF")));
                    item.vl_IBSMun = Convert.ToDouble(reader.GetValue(reader.GetOrdinal("vl_IBSMun")));
                    item.vl_IBS = Convert.ToDouble(reader.GetValue(reader.GetOrdinal("vl_IBS")));
                    item.vl_CBS = Convert.ToDouble(reader.GetValue(reader.GetOrdinal("vl_CBS")));
                    item.vl_tot_cfe = Convert.ToDouble(reader.GetValue(reader.GetOrdinal("vl_tot_cfe")));
                    // The reader still points at this row, so the inherited
                    // AlimentaValoresCorrentes sees the same row's values; it has to run before
                    // the next Read moves on.
                    item.AlimentaValoresCorrentes(reader);
                    lista.Add(item);
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
            }
            return lista;
        }

    }

}
