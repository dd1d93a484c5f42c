/*
 * Works out the next RV number for a point-of-sale terminal, and in the newer flow a numbering
 * range, from the last RV stored for that store, terminal and series. Both lookup methods build a
 * month-specific table name from the given date. When the table is missing they return a one-item
 * list from PreencheRV with RV 0, so the caller can try again. ConsultaFaixaRV adds a random
 * offset to the last stored RV. ConsultaRV_Faixa compares the caller's current RV with the stored
 * maximum; when the caller is not ahead, it retires the active cadecf_faixa range, inserts a new
 * one, and returns a jumped RV together with the new range start.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Runtime.Serialization;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;
using DorveTo.Model;
using Newtonsoft.Json;
using System.Reflection;

namespace DorveTo.Model
{
    public class FaixaRV : BaseModel
    {
        /// <summary>
        /// One instance shared by every call, so offsets come from a single sequence instead of a
        /// new seed per request.
        /// </summary>
        private static Random random = new Random();
        private static int FaixaInicial = 0;
        /// <summary>
        /// Exclusive upper bound for Random.Next, so offsets run from 0 to 9999.
        /// </summary>
        private static int FaixaFinal = 10000;

        [DataMember(Name = "rv")]
        public int RV { get; set; }
        /// <summary>
        /// In BuscaUltimoRV_Faixa this holds the highest final of cadecf_faixa, and in results from
        /// ConsultaRV_Faixa it holds the start of the new range.
        /// </summary>
        [DataMember(Name = "faixanumercaoinicial")]
        public int FaixaNumercaoInicial { get; set; }

        /// <summary>
        /// Consulta que atende as versões menores que 1.53.5.2
        /// </summary>
        public static List<FaixaRV> ConsultaFaixaRV(int filial, int caixa, int serie, string data)
        {
            try
            {
                //Busca último RV exportado para o caixa/serie da filial
                int UltRV = BuscaUltimoRV(filial, caixa, serie, data)[0].RV;

                // When the lookup returns an empty list, indexing [0] throws and the catch returns
                // RV 0; with a last RV of 150 the result is 150 plus 0 to 9999.
                return PreencheRV(UltRV + GerarRVAleatorio());
            }
            catch (Exception)
            {
                return PreencheRV(0);
            }
        }

        public static List<FaixaRV> BuscaUltimoRV(int filial, int caixa, int serie, string data)
        {
            try
            {
                List<FaixaRV> listaRetorno = new List<FaixaRV>();

                //Tabela Linear
                string strTabela = "wslinear";
                string strTabLocal, query;
                //Atribui mes e ano atual ao nome da tabela               
                DateTime dataConvertida = Convert.ToDateTime(data);
                // The name is the prefix, then the month and two-digit year, then the suffix, so
                // each month's movements are read from their own table.
                strTabLocal = strTabela + dataConvertida.ToString("MMyy") + "_arqs";

                //Verifica se existe a tabela
                if (!TabelaExiste(strTabLocal))
                    return PreencheRV(0);   //Retorna 0 para que seja realizada outra tentativa

                //Consulta o último RV
                query = string.Format(@"SELECT rv FROM {0} WHERE caixa = {1} AND serie = {2} AND loja = {3} ORDER BY datamov DESC LIMIT 1",
                    strTabLocal, caixa, serie, filial);

                // The query sorts by datamov descending with LIMIT 1, so the list holds at most
                // one row: the most recent RV, not the largest.
                using (IDbConnection connectionDB = DBHelper.ConexaoBD(BancoConexao.WSLinear))
                using (IDataReader reader = DBHelper.RecuperaReader(query, connectionDB, -1, CommandBehavior.Default))
                {
                    if (DBHelper.HasRow(reader))
                    {
                        while (reader.Read())
                        {
                            FaixaRV readRetorno = new FaixaRV();
                            readRetorno.RV = reader.GetInt32(reader.GetOrdinal("rv"));
                            listaRetorno.Add(readRetorno);
                            // Fills the inherited current values from the same reader row after RV
                            // has been set explicitly.
                            readRetorno.AlimentaValoresCorrentes(reader);
                        }
                    }

                    Util.CriarLog("Consulta Faixa RV - PDV" + JsonConvert.SerializeObject(listaRetorno));

                    return listaRetorno;
                }
            }
            catch (Exception e)
            {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod());
                // Any failure, including a date string that cannot be converted, gives a one-item
                // list with RV 0 rather than an exception.
                return PreencheRV(0);
            }
        }

        /// <summary>
        /// Every path of the public methods returns through here or a database list, so callers
        /// always read element [0]; faixa defaults to 0 when no range applies.
        /// </summary>
        private static List<FaixaRV> PreencheRV(int numRV, int faixa = 0)
        {
            List<FaixaRV> listaRetorno = new List<FaixaRV>();

            FaixaRV readRetorno = new FaixaRV();
            readRetorno.RV = numRV;
            readRetorno.FaixaNumercaoInicial = faixa;
            listaRetorno.Add(readRetorno);

            return listaRetorno;
        }

        private static int GerarRVAleatorio()
        {
            try
            {
                return random.Next(FaixaInicial, FaixaFinal);
            }
            catch (Exception)
            {
                // Fallback offset if Random.Next throws, keeping the returned RV above the stored
                // one.
                return 1;
            }
        }

        #region [Nova consulta Faixa RV Para versão maior que 1.54.3]

        /// <summary>
        /// Consulta que atende versões iguais e maiores que 1.54.3
        /// </summary>  
        public static List<FaixaRV> ConsultaRV_Faixa(int filial, int caixa, int serie, string data, int rvAtual)
        {
            try
            {
                //Busca último RV exportado para o caixa/serie da filial
                List<FaixaRV> listaRVFaixa = BuscaUltimoRV_Faixa(filial, caixa, serie, data);

                // Null comes from a failed BuscaUltimoRV_Faixa, in which case the caller's own RV
                // is handed back unchanged.
                if (listaRVFaixa != null && listaRVFaixa.Count > 0)
                {
                    foreach (FaixaRV item in listaRVFaixa)
                    {
                        //Se o RV Atual for menor OU Igual ao último RV gravado no PDV...
                        if (rvAtual <= item.RV)
                        {
                            //Desabilitar faixa antiga, criar nova faixa e retornar primeiro RV da nova faixa
                            CriarNovaFaixa(filial, caixa, serie, item.FaixaNumercaoInicial);

                            //Gerar número aleatório e acrescentar ao último RV
                            rvAtual = item.RV + GerarRVAleatorio();


                            // Example: rvAtual 120, stored RV 150, highest final 7000. A range
                            // from 12001 to 14000 is inserted, and the return is RV 150 plus an
                            // offset with start 12001. When the month table is missing, the stored
                            // values are 0, so any rvAtual of 0 or less creates a range from 5001
                            // to 7000.
                            return PreencheRV(rvAtual, item.FaixaNumercaoInicial + 5001);
                        }
                    }
                }

                // Reached when the caller's RV is already greater than every stored RV; the range
                // start is left at 0.
                return PreencheRV(rvAtual); //retornar último rv do pdv
            }
            catch (Exception)
            {
                return PreencheRV(0);
            }
        }
        public static List<FaixaRV> BuscaUltimoRV_Faixa(int filial, int caixa, int serie, string data)
        {
            try
            {
                List<FaixaRV> listaRetorno = new List<FaixaRV>();

                //Tabela Linear
                string strTabela = "wslinear";
                string strTabLocal, query;
                //Atribui mes e ano atual ao nome da tabela               
                DateTime dataConvertida = Convert.ToDateTime(data);
                strTabLocal = strTabela + dataConvertida.ToString("MMyy") + "_arqs";

                //Verifica se existe a tabela
                if (!TabelaExiste(strTabLocal))
                    return PreencheRV(0);   //Retorna 0 para que seja realizada outra tentativa

                //Consulta o último RV
                query = string.Format(@"SELECT COALESCE((SELECT MAX(rv) FROM {0} WHERE caixa = {1} AND serie = {2} AND loja = {3}), 0) AS rv, ", strTabLocal, caixa, serie, filial) +
                          string.Format(@"COALESCE((SELECT MAX(final) FROM cadecf_faixa WHERE filial = {0} AND caixa = {1} AND serie = {2}), 0) AS final", filial, caixa, serie);

                // Both columns are COALESCE'd scalar subqueries in a SELECT with no FROM, so one
                // row comes back, with 0 for a terminal that has no movements or ranges.
                using (IDbConnection connectionDB = DBHelper.ConexaoBD(BancoConexao.WSLinear))
                using (IDataReader reader = DBHelper.RecuperaReader(query, connectionDB, -1, CommandBehavior.Default))
                {
                    if (DBHelper.HasRow(reader))
                    {
                        while (reader.Read())
                        {
                            FaixaRV readRetorno = new FaixaRV();
                            readRetorno.RV = reader.GetInt32(reader.GetOrdinal("rv"));
                            // The final column, the highest range end, is stored here;
                            // ConsultaRV_Faixa offsets it by 5001 for the next range start.
                            readRetorno.FaixaNumercaoInicial = reader.GetInt32(reader.GetOrdinal("final"));
                            listaRetorno.Add(readRetorno);
                            readRetorno.AlimentaValoresCorrentes(reader);
                        }
                    }

                    Util.CriarLog("Consulta Faixa e Último RV - PDV" + JsonConvert.SerializeObject(listaRetorno));

                    return listaRetorno;
                }
            }
            catch (Exception e)
            {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod());
                // Unlike BuscaUltimoRV, a failure here yields null, which ConsultaRV_Faixa tests
                // before iterating.
                return null;
            }
        }

        /// <summary>
        /// The update runs before the insert so that rows still at status 1 become status 2, and
        /// afterwards only the new row is at status 1. The new range runs from faixa + 5001 to
        /// faixa + 7000.
        /// </summary>
        private static void CriarNovaFaixa(int filial, int caixa, int serie, int faixa)
        {
            try
            {
                //Desabilitar Faixa de numeração atual
                BaseModel.ExecutaQuery(string.Format(@"update cadecf_faixa set status = 2 where caixa = {0} and serie = {1} and filial = {2} and status = 1",
                   caixa, serie, filial));

                Util.CriarLog(string.Format("Desabilitado Faixa de Numeração Antiga - Desabilitada caixa = {0} and serie = {1} and filial = {2}", caixa, serie, filial), "", "", false, false, false, false);

                //Criar nova Faixa de numeração
                BaseModel.ExecutaQuery(string.Format(@"insert into cadecf_faixa (filial, serie, caixa, inicial, final, status) values({0}, {1}, {2}, {3}, {4}, 1)",
                 filial, serie, caixa, faixa + 5001, faixa + 7000));

                Util.CriarLog(string.Format("Criado nova Faixa de Numeração - Nova Faixa Inicial: {0} - ID: {1}", faixa + 5001, faixa + 7000), "", "", false, false, false, false);

            }
            catch (Exception e)
            {
                // Errors are only logged, so ConsultaRV_Faixa still returns the jumped RV and the
                // new range start even if the insert did not happen.
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod());

            }
        }
        #endregion
    }
}
