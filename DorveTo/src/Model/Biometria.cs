/*
 * Static data-access helpers for the PDV biometric registration, working against the WSLinear
 * database. The three query methods each open a connection and a reader, build one Biometria per
 * row, log the list as JSON and return it. On an exception they log through TrataErroLog and
 * return null, so null means failure and an empty list means no matching rows. GravaBio and
 * DeletaBio report success or failure as true or false in the same way. Integer arguments are
 * formatted straight into the SQL text, and text arguments pass through Escapa first.
 */
using System;
using System.Data;
using System.Runtime.Serialization;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;
using System.Collections.Generic;
using Newtonsoft.Json;
using System.Reflection;

namespace DorveTo.Model
{
    /// <summary>
    /// The same type is the row for every query, and each query fills only the fields it selects;
    /// the rest stay at 0 or null.
    /// </summary>
    public class Biometria : BaseModel
    {
        [DataMember(Name = "emp_codigo")]
        public Int32 emp_codigo { get; set; }

        [DataMember(Name = "codigo")]
        public string codigo { get; set; }

        [DataMember(Name = "nome")]
        public string nome { get; set; }

        /// <summary>
        /// The value is serialized under the name pr_valor, the column it is read from, whatever
        /// the tipo of the query that produced it.
        /// </summary>
        [DataMember(Name = "pr_valor")]
        public int qtdBio { get; set; }

        public static List<Biometria> ConsultaFilial()
        {
            try
            {
                List<Biometria> listaRetorno = new List<Biometria>();

                // Only companies flagged active are returned, so inactive ones never reach the
                // caller.
                string query = @"SELECT emp_codigo FROM empresa WHERE emp_ativa = 1";

                using (IDbConnection connectionDB = DBHelper.ConexaoBD(BancoConexao.WSLinear))
                using (IDataReader reader = DBHelper.RecuperaReader(query, connectionDB, -1, CommandBehavior.Default))
                {
                    if (DBHelper.HasRow(reader))
                    {
                        while (reader.Read())
                        {
                            Biometria readRetorno = new Biometria();
                            readRetorno.emp_codigo = reader.GetInt32(reader.GetOrdinal("emp_codigo"));
                            listaRetorno.Add(readRetorno);
                            // This runs after Add, but the list holds the same reference, so
                            // anything it sets on readRetorno appears in the returned list.
                            readRetorno.AlimentaValoresCorrentes(reader);
                        }
                    }
                    else
                    {
                        Biometria readRetorno = new Biometria();
                        readRetorno.emp_codigo = 0;
                    }
                    // The log is written even when the list is empty.
                    Util.CriarLog("Consulta de Filial - Cadastro Biometria PDV" + JsonConvert.SerializeObject(listaRetorno));

                    return listaRetorno;
                }
            }
            catch (Exception e)
            {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod());
                return null;
            }
        }

        public static List<Biometria> ConsultaOperador(int filial)
        {
            try
            {
                List<Biometria> listaRetorno = new List<Biometria>();

                // numero is aliased to codigo so the column name matches the ordinal lookup below;
                // filial is an int, so only a number can be formatted in.
                string query = string.Format(@"SELECT numero as codigo, nome FROM operador WHERE empresa = {0}", filial);

                using (IDbConnection connectionDB = DBHelper.ConexaoBD(BancoConexao.WSLinear))
                using (IDataReader reader = DBHelper.RecuperaReader(query, connectionDB, -1, CommandBehavior.Default))
                {
                    if (DBHelper.HasRow(reader))
                    {
                        while (reader.Read())
                        {
                            Biometria readRetorno = new Biometria();
                            // codigo is read as text even though it comes from numero, and
                            // GravaBio and DeletaBio take the operator as an int.
                            readRetorno.codigo = reader.GetString(reader.GetOrdinal("codigo"));
                            readRetorno.nome = reader.GetString(reader.GetOrdinal("nome"));
                            listaRetorno.Add(readRetorno);
                            readRetorno.AlimentaValoresCorrentes(reader);
                        }
                    }
                    else
                    {
                        Biometria readRetorno = new Biometria();
                        readRetorno.codigo = "0";
                    }
                    Util.CriarLog("Consulta de Operador - Cadastro Biometria PDV" + JsonConvert.SerializeObject(listaRetorno));

                    return listaRetorno;
                }
            }
            catch (Exception e)
            {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod());
                return null;
            }
        }

        /// <summary>
        /// Example: filial 5, filtro 1, tipo 1 gives "SELECT pr_valor FROM parametro WHERE
        /// pr_chave = 'PDV_QUANTIDADE_DIGITAIS_LIBERACAO' and empresa = 5 GROUP BY pr_valor LIMIT
        /// 1".
        /// </summary>
        public static List<Biometria> ConsultaParamertroBio(int filial, int filtro = 0, int tipo = 1)
        {
            try
            {
                List<Biometria> listaRetorno = new List<Biometria>();               

                //tipo 1 = qtd digitais
                string query = "SELECT pr_valor FROM parametro WHERE ";
                // Only tipo values 1 and 2 append a key condition.
                if (tipo == 1)
                {
                    query += " pr_chave = 'PDV_QUANTIDADE_DIGITAIS_LIBERACAO'";
                }

                //tipo 2 = marca modelo
                if (tipo == 2)
                {
                    query += " pr_chave = 'PDV_BIOMETRIA_MEASURE'";                    
                }

                // With any filtro other than 1, filial is ignored and the row may come from any
                // company.
                if (filtro == 1)
                    query += string.Format(" and empresa = {0}", filial);

                // GROUP BY with LIMIT 1 yields at most one distinct value, so the list has zero or
                // one element.
                query += " GROUP BY pr_valor LIMIT 1"; 

                using (IDbConnection connectionDB = DBHelper.ConexaoBD(BancoConexao.WSLinear))
                using (IDataReader reader = DBHelper.RecuperaReader(query, connectionDB, -1, CommandBehavior.Default))
                {
                    if (DBHelper.HasRow(reader))
                    {
                        while (reader.Read())
                        {
                            Biometria readRetorno = new Biometria();
                            // pr_valor is read as a 32-bit integer for both tipo values.
                            readRetorno.qtdBio = reader.GetInt32(reader.GetOrdinal("pr_valor"));
                            listaRetorno.Add(readRetorno);
                            readRetorno.AlimentaValoresCorrentes(reader);
                        }
                    }
                    else
                    {
                        Biometria readRetorno = new Biometria();
                        readRetorno.qtdBio = 0;
                    }
                    Util.CriarLog("Consulta de Qtde.Bio - Cadastro Biometria PDV" + JsonConvert.SerializeObject(listaRetorno));

                    return listaRetorno;
                }
            }
            catch (Exception e)
            {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod());
                return null;
            }
        }

        /// <summary>
        /// The insert runs before the flag update, so an exception in the insert leaves
        /// operador.biometria untouched and returns false.
        /// </summary>
        public static bool GravaBio(int filial, string key, int opr, string biFIR, string template, int MarcaModelo)
        {
            try
            {
                // Columns are filled by position, so biFIR goes into template and template goes
                // into hashbio.
                BaseModel.ExecutaQuery("INSERT INTO operador_biometria (Filial, sKey, ID_opr, template, hashbio, idmarcamodelo) " +
                    string.Format("VALUES ({0}, '{1}', {2}, '{3}', '{4}', {5})", filial, Escapa(key), opr, Escapa(biFIR), Escapa(template), MarcaModelo));

                // Both numero and empresa must match, because an operator number alone is not
                // unique across companies.
                BaseModel.ExecutaQuery(string.Format("update operador set biometria = 1 where numero = {0} and empresa = {1}", opr, filial));

                Util.CriarLog("Gravar Biometria - Cadastro Biometria PDV - Filial: " + filial.ToString() + " - Opr: " + opr.ToString() + " - Modelo: " + MarcaModelo.ToString());

                return true;

            }
            catch (Exception e)
            {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod());
                return false;
            }
        }

        /// <summary>
        /// Only rows matching the operator, company and MarcaModelo are removed, so templates of
        /// other models survive.
        /// </summary>
        public static bool DeletaBio(int filial, int opr, int MarcaModelo, bool bExecutar = true)
        {
            try
            {
                string query = string.Format(@"delete from operador_biometria where id_opr = {0} and filial = {1} and idmarcamodelo = {2}", opr, filial, MarcaModelo);

                // With bExecutar false the statement is built but not run, and the method still
                // logs and returns true.
                if (bExecutar)
                    BaseModel.ExecutaQuery(query);

                Util.CriarLog("Deleta Biometria - Cadastro Biometria PDV - Filial: " + filial.ToString() + " - Opr: " + opr.ToString() + " - Modelo: " + MarcaModelo.ToString());

                return true;
            }
            catch (Exception e)
            {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod());
                return false;
            }
        }

        private static string Escapa(string valor)
        {
            // Doubling each single quote keeps the value inside its SQL string literal, for
            // example a'b becomes a''b; a null stays null, which string.Format renders as empty
            // text.
            return valor == null ? null : valor.Replace("'", "''");
        }
    }
}
