/*
 * Reads sales receipts from log tables that are joined per period, builds a VendaPDV payload for
 * each receipt, and posts it as JSON to the EPROMO integration's vendas/pdv-etl endpoint. For
 * receipts flagged as cancelled it sends a DELETE instead. The EnviarVenda overloads choose stores
 * and ask VendasPendentes for receipt keys (cupom, caixa, data) that have no epromo_logs row, or
 * whose row shows an error or a reprocessing flag. Each key then goes to ProcessarEnvioVendas,
 * which calls GerarVenda to read the totals, items and payment rows. Every temporary table a batch
 * creates is collected in the static listaTabelasLog and dropped by ExcluirTabelasTemporarias once
 * the batch ends. ReenviarVendas first deletes receipts that were already sent and then posts them
 * again over the affected stores.
 */
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Net.Http;

namespace MideZo.Model.SGWeb.AppPromocao
{
    public class EnvioVendas : BaseModel, IEntidadeIntegracao
    {
        public DateTime Data { get; set; }
        public string Hora { get; set; }
        public string Json { get; set; }
        public int Filial { get; set; }
        public int Caixa { get; set; }
        public int Cupom { get; set; }
        public string TabelaLog { get; set; }
        public bool Cancelamento { get; set; }
        public bool Reprocessamento { get; set; }
        /// <summary>
        /// Names of temporary tables waiting to be dropped. VendasPendentes adds each joined log
        /// table it builds, and the batch methods add their product copy. Because the list is
        /// static, every caller in the process shares it, and ExcluirTabelasTemporarias empties it.
        /// </summary>
        private static List<string> listaTabelasLog = new List<string>();

        /// <summary>
        /// In VendasPendentes, CupomCancelado filters on me.tipo = 2 and marks the results as
        /// cancellations. Any other value filters on a non-empty consumer and marks them as sales
        /// to post.
        /// </summary>
        public enum TipoCupom
        {
            Efetivo = 1,
            CupomCancelado = 6
        }

        /// <summary>
        /// Hands the HTTP response and this receipt to a new EnvioVendasLogs. Any exception from it
        /// reaches the caller.
        /// </summary>
        public void RegistrarLogEnvio(HttpResponseMessage response)
        {
            EnvioVendasLogs logs = new EnvioVendasLogs();

            try
            {
                logs.RegistrarLogEnvio(response, this);
            }
            catch (Exception ex)
            {
                throw;
            }
            finally
            {
                if (logs != null) logs = null;
            }
        }

        /// <summary>
        /// Posts the pending receipts of every company with stock movement, using the default
        /// window from one month ago to now. Unlike the other overloads it returns false on any
        /// exception instead of throwing. In that case the cleanup step is not reached, and the
        /// tables stay in listaTabelasLog until a later successful batch drops them.
        /// </summary>
        public static bool EnviarVenda()
        {
            try
            {
                // One product copy is shared by all stores in this batch and is used to look up
                // item descriptions and barcodes.
                string tabelaEs1p = ProdutoCurvaABC.CriarCopiaEs1P();
                List<Empresa> empresas = Empresa.TodasComMovimentoEstoque();
                List<EnvioVendas> pendentes;
                foreach (Empresa empresa in empresas)
                {
                    pendentes = VendasPendentes(empresa.Codigo, TipoCupom.Efetivo);
                    foreach (EnvioVendas p in pendentes)
                    {
                        ProcessarEnvioVendas(p, tabelaEs1p, empresa.Cnpj);
                    }
                }

                // The copy joins the log tables that VendasPendentes registered, so one call drops
                // all of them.
                listaTabelasLog.Add(tabelaEs1p);
                ExcluirTabelasTemporarias(listaTabelasLog);

                return true;
            }
            catch (Exception ex)
            {
                return false;
            }
        }

        /// <summary>
        /// Store codes arrive as strings. The filter is concatenated straight after the base
        /// condition in VendasPendentes, so it must start with its own connective, for example "
        /// and me.caixa = '001'". Exceptions are rethrown.
        /// </summary>
        public static bool EnviarVenda(List<string> filiais, DateTime initialDate, DateTime finalDate, string filter)
        {
            string copiaEs1p;

            try
            {
                copiaEs1p= ProdutoCurvaABC.CriarCopiaEs1P();
                filiais.ForEach(emp =>
                {
                    int _empresa;
                    // A failed parse leaves 0, so a code such as "abc" or "0" is skipped by the
                    // check below.
                    Int32.TryParse(emp, out _empresa);

                    if (_empresa > 0)
                    {
                        List<EnvioVendas> pendentes = VendasPendentes(_empresa, TipoCupom.Efetivo, initialDate, finalDate, filter);
                        foreach (EnvioVendas p in pendentes)
                        {
                            ProcessarEnvioVendas(p, copiaEs1p, Empresa.ObterCnpj(_empresa));
                        }
                    }
                });

                listaTabelasLog.Add(copiaEs1p);
                ExcluirTabelasTemporarias(listaTabelasLog);

                return true;
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        /// <summary>
        /// The default filter selects epromo_logs rows recorded as POST requests that returned
        /// status 200.
        /// </summary>
        public static bool ReenviarVendas()
        {
            return ReenviarVendas("codigo_retorno = 200 and verbo_http = 'POST'");
        }

        /// <summary>
        /// The filter is a SQL condition that ListaReenvioVendas adds with " and ". An empty filter
        /// returns false without querying. Every listed receipt is deleted on the remote side, and
        /// its store is then sent again from the earliest listed date up to now. For example,
        /// receipts from the 3rd and the 10th for stores 1 and 2 give stores {"1","2"} and a window
        /// starting on the 3rd.
        /// </summary>
        public static bool ReenviarVendas(string filter)
        {
            try
            {
                if (String.IsNullOrEmpty(filter)) return false;

                // _initialDate starts at the current time and only moves earlier, while _finalDate
                // stays at the current time.
                DateTime _initialDate = DateTime.Now;
                DateTime _finalDate = DateTime.Now;
                List<string> _filiais = new List<string>();
                
                List<EnvioVendas> reenviar = ListaReenvioVendas(filter);
                foreach (EnvioVendas p in reenviar)
                {
                    if (_initialDate > p.Data) _initialDate = p.Data;
                    // Stores are kept as distinct strings because EnviarVenda parses them back to
                    // numbers.
                    if (!_filiais.Contains(p.Filial.ToString())) _filiais.Add(p.Filial.ToString());

                    // ListaReenvioVendas sets Cancelamento on every entry, so ProcessarExclusao
                    // always issues the DELETE here.
                    ProcessarExclusao(p, Empresa.ObterCnpj(p.Filial));                    
                }

                // EnviarVenda either returns true or throws, so its result is not checked.
                if (reenviar.Count > 0) EnviarVenda(_filiais, _initialDate, _finalDate);

                return true;
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        public static bool EnviarVenda(List<string> filiais, DateTime initialDate, DateTime finalDate)
        {
            return EnviarVenda(filiais, initialDate, finalDate, "");
        }

        /// <summary>
        /// Posts a list of receipts that the caller has already chosen. Each entry must have
        /// TabelaLog set, because GerarVenda reads from it. Only the product copy made here is
        /// dropped, and listaTabelasLog is left untouched.
        /// </summary>
        public static bool ProcessarEnvioVendas(List<EnvioVendas> pendentes)
        {
            try
            {
                string tabelaEs1p = ProdutoCurvaABC.CriarCopiaEs1P();
                string cnpjEmpresa;
                foreach (EnvioVendas p in pendentes)
                {
                    cnpjEmpresa = Empresa.ObterCnpj(p.Filial);
                    ProcessarEnvioVendas(p, tabelaEs1p, cnpjEmpresa);
                }

                ExcluirTabelasTemporarias(new List<string> { tabelaEs1p });

                return true;
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        /// <summary>
        /// Builds the payload for one receipt, stores its JSON in p.Json and posts it. Returns true
        /// when no exception occurs and otherwise rethrows.
        /// </summary>
        public static bool ProcessarEnvioVendas(EnvioVendas p, string copiaEs1p, string cnpjEmpresa)
        {
            VendaPDV venda = null;

            try
            {
                Integracao c = new Integracao(Integracao.IdIntegracao.EPROMO);
                venda = GerarVenda(p, copiaEs1p, cnpjEmpresa);
                if (venda != null)
                {                    
                    // The path is concatenated directly onto BaseUrl, so BaseUrl must end with a
                    // separator.
                    string url = c.BaseUrl + "vendas/pdv-etl";
                    p.Json = ToJson(venda);
                    Http.Post(url, p.Json, true, p);
                }

                return true;
            }
            catch (Exception ex)
            {
                venda = null;
                throw;
            }
        }

        /// <summary>
        /// Resolves the CNPJ of each entry from its own Filial, so the list may mix stores.
        /// </summary>
        public static bool ProcessarExclusao(List<EnvioVendas> pendentes)
        {
            try
            {
                string cnpjEmpresa;
                foreach (EnvioVendas p in pendentes)
                {
                    cnpjEmpresa = Empresa.ObterCnpj(p.Filial);
                    ProcessarExclusao(p, cnpjEmpresa);
                }

                return true;
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        /// <summary>
        /// Only entries with Cancelamento set produce a request; the others return true without
        /// contacting the API. The numbers in the URL are not padded, so caixa 3 and cupom 1234
        /// give ".../caixa/3/cupom/1234".
        /// </summary>
        public static bool ProcessarExclusao(EnvioVendas p, string cnpjEmpresa)
        {
            try
            {
                Integracao c = new Integracao(Integracao.IdIntegracao.EPROMO);
                if (p.Cancelamento)
                {
                    string urlCancelarVenda = c.BaseUrl + "vendas/pdv-etl/empresas/" + cnpjEmpresa + "/caixa/" + p.Caixa.ToString() + "/cupom/" + p.Cupom.ToString();
                    Http.Delete(urlCancelarVenda, p);
                }

                return true;
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        /// <summary>
        /// Uses every company with stock movement and passes each company's Id as the store key,
        /// with no extra filter.
        /// </summary>
        public static bool DeletarVenda(DateTime initialDate, DateTime finalDate)
        {
            return DeletarVenda(
                    Empresa.TodasComMovimentoEstoque().Select(e => e.Id.ToString()).ToList(),
                    initialDate,
                    finalDate,
                    ""
           );
        }

        /// <summary>
        /// For each numeric, positive store code, lists its cancelled receipts between the two
        /// dates, which VendasCanceladas widens to whole months, and sends a DELETE for each.
        /// </summary>
        public static bool DeletarVenda(List<string> filiais, DateTime initialDate, DateTime finalDate, string filter)
        {
            VendaPDV venda = null;
            try
            {                

                filiais.ForEach(emp =>
                {
                    int _empresa;
                    Int32.TryParse(emp, out _empresa);

                    if (_empresa > 0)
                    {
                        venda = new VendaPDV();
                        List<EnvioVendas> pendentes = VendasCanceladas(_empresa, TipoCupom.Efetivo, initialDate, finalDate, filter);
                        foreach (EnvioVendas p in pendentes)
                        {
                            ProcessarExclusao(p, Empresa.ObterCnpj(_empresa));
                        }
                    }
                });

                return true;
            }
            catch (Exception ex)
            {
                venda = null;
                throw;
            }
        }

        /// <summary>
        /// Deletes the cancelled receipts of every company using the default one-month window. For
        /// example, run on the 15th of a month, the window reaches back to the 1st of the previous
        /// month and up to the last day of the current month.
        /// </summary>
        public static bool DeletarVenda()
        {
            try
            {
                List<Empresa> empresas = Empresa.TodasComMovimentoEstoque();
                List<EnvioVendas> pendentes;
                foreach (Empresa empresa in empresas)
                {
                    var venda = new VendaPDV();
                    pendentes = VendasCanceladas(empresa.Codigo, TipoCupom.CupomCancelado);
                    foreach (EnvioVendas p in pendentes)
                    {
                        ProcessarExclusao(p, empresa.Cnpj);
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        /// <summary>
        /// Fills the payload with three queries. The first reads header totals from p.TabelaLog and
        /// logdesconto, the second reads item lines joined to the product copy and to exclusive
        /// discounts, and the third reads payment rows from the store's monthly fin table. If the
        /// header query matches nothing, those fields keep their defaults, but the item and payment
        /// queries still run.
        /// </summary>
        private static VendaPDV GerarVenda(EnvioVendas p, string copiaEs1p, string cnpjEmpresa)
        {
            VendaPDV venda = new VendaPDV();

            try
            {
                // Keys are compared as zero-padded text, so cupom 42 with caixa 7 becomes cupom =
                // '000042' and caixa = '007'.
                string condicao = "cupom = '" + p.Cupom.ToString("000000") + "' and caixa = '" + p.Caixa.ToString("000") + "' and data = '" + p.Data.ToString("yyyy-MM-dd") + "' ";

                string sql = "select me.consumidor, me.data, me.hora, me.operador, ";
                // Only rows with tipo = 1 count toward the item count, gross total, discount and
                // surcharge.
                sql += "(select coalesce(count(*),0) as qtde from " + p.TabelaLog + " where " + condicao + " and tipo = 1 ) as qtdeItem,";
                sql += "(select coalesce(sum(quant * prunit),0) as total from " + p.TabelaLog + " where " + condicao + " and tipo = 1 ) as totalBruto,";
                sql += "(select coalesce(sum(desconto),0) as total from " + p.TabelaLog + " where " + condicao + " and tipo = 1 ) as totalDesconto,";
                sql += "(select coalesce(sum(acrescimo),0) as total from " + p.TabelaLog + " where " + condicao + " and tipo = 1 ) as totalAcrescimo,";
                // Discount rows with tipo 7 feed the exclusive totals and count. The next line
                // sums the other tipos as the non-exclusive total.
                sql += "(select coalesce(sum(vlr_desconto),0) as desconto from logdesconto where " + condicao + " and tipo = 7 and empresa = " + p.Filial + " ) as totalDescontEpromo,";
                sql += "(select coalesce(sum(vlr_desconto),0) as desconto from logdesconto where " + condicao + " and tipo <> 7 and empresa = " + p.Filial + " ) as totalDescontNaoEpromo,";
                sql += "(select coalesce(count(*),0) as qtde from logdesconto where " + condicao + " and tipo = 7 and empresa = " + p.Filial + " ) as qtdeItensEpromo,";
                // This count has no tipo condition, so it includes the tipo 7 rows as well.
                sql += "(select coalesce(count(*),0) as qtde from logdesconto where " + condicao + " and empresa = " + p.Filial + ") as qtdeItensNaoEpromo";
                // Grouping by the receipt key yields one row per receipt. If there were several
                // rows, each would overwrite the same fields.
                sql += " from " + p.TabelaLog + " me where " + condicao + " group by me.cupom, me.caixa, me.data";

                using (IDbConnection conn = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                {
                    using (IDataReader rdr = DBHelper.RecuperaReader(sql, conn, -1, CommandBehavior.Default))
                    {
                        while (rdr.Read())
                        {
                            venda.cnpjEmpresa = cnpjEmpresa;
                            venda.cpfCliente = rdr.GetString(rdr.GetOrdinal("consumidor"));
                            venda.dataVenda = rdr.GetDateTime(rdr.GetOrdinal("data")).ToString("yyyy-MM-dd");
                            venda.horaVenda = rdr.GetString(rdr.GetOrdinal("hora"));
                            venda.numeroCupom = p.Cupom;
                            venda.numeroCaixa = p.Caixa;
                            venda.operador = rdr.GetInt32(rdr.GetOrdinal("operador"));
                            venda.quantidadeItens = rdr.GetInt32(rdr.GetOrdinal("qtdeItem"));
                            venda.quantidadeItensComDesconto = rdr.GetInt32(rdr.GetOrdinal("qtdeItensNaoEpromo"));
                            venda.quantidadeItensComDescontoExclusivo = rdr.GetInt32(rdr.GetOrdinal("qtdeItensEpromo"));
                            venda.totalDescontoExclusivo = rdr.GetDecimal(rdr.GetOrdinal("totalDescontEpromo"));
                            venda.totalDescontoNaoExclusivo = rdr.GetDecimal(rdr.GetOrdinal("totalDescontNaoEpromo"));
                            venda.totalDesconto = rdr.GetDecimal(rdr.GetOrdinal("totalDesconto"));
                            // The remainder of the discount after both logged kinds: for example,
                            // a total of 10 with 4 exclusive and 3 non-exclusive gives 3.
                            venda.totalOutrosDescontos = venda.totalDesconto - venda.totalDescontoExclusivo - venda.totalDescontoNaoExclusivo;
                            venda.totalAcrescimos = rdr.GetDecimal(rdr.GetOrdinal("totalAcrescimo"));
                            venda.totalBruto = rdr.GetDecimal(rdr.GetOrdinal("totalBruto"));
                            // For example, gross 100 minus discount 10 plus surcharge 2 gives a
                            // net of 92.
                            venda.totalLiquido = venda.totalBruto - venda.totalDesconto + venda.totalAcrescimos;

                        }
                    }
                }

                // The item query also matches the store through me.loja, because the joins below
                // use the store too.
                condicao = string.Format("me.cupom = '{0}' and me.caixa = '{1}' and me.data = '{2}' and me.loja = {3}", p.Cupom.ToString("000000"), p.Caixa.ToString("000"),p.Data.ToString("yyyy-MM-dd"), p.Filial);

                sql = "select es1p_rel.es1_desc, es1p_rel.es1_codbarra, me.codprod, me.quant, me.prunit, me.desconto, me.total, coalesce(log.vlr_desconto,0) as descExclusivo, me.tipo";
                // Left joins keep items that have no product row. Their description and barcode
                // are then null and become "" below.
                sql += " from " + p.TabelaLog + " me left join " + copiaEs1p + " es1p_rel on es1p_rel.es1_cod = me.codprod ";
                // Only tipo 7 discounts are joined per item, so descExclusivo is positive only for
                // items with an exclusive discount.
                sql += " left join logdesconto log on log.cupom = me.cupom and log.caixa = me.caixa and log.data = me.data and log.item = me.item and log.tipo = 7 and log.empresa = me.loja ";
                sql += " where " + condicao;
                sql += " group by me.cupom, me.caixa, me.data, me.loja, me.item order by me.cupom, me.caixa, me.data, me.loja, me.item ";

                using (IDbConnection conn = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                {
                    using (IDataReader rdr = DBHelper.RecuperaReader(sql, conn, -1, CommandBehavior.Default))
                    {
                        while (rdr.Read())
                        {
                            ProdutoVenda prod = new ProdutoVenda();
                            prod.descricaoVenda = rdr.IsDBNull(rdr.GetOrdinal("es1_desc")) ? "" : rdr.GetString(rdr.GetOrdinal("es1_desc"));
                            prod.codigoReferenciaERP = rdr.GetInt32(rdr.GetOrdinal("codprod"));
                            prod.codigoBarras = rdr.IsDBNull(rdr.GetOrdinal("es1_codbarra")) ? "" : rdr.GetString(rdr.GetOrdinal("es1_codbarra"));
                            prod.quantidade = rdr.GetDecimal(rdr.GetOrdinal("quant"));
                            prod.precoUnitario = rdr.GetDecimal(rdr.GetOrdinal("prunit"));
                            prod.totalDesconto = rdr.GetDecimal(rdr.GetOrdinal("desconto"));
                            prod.total = rdr.GetDecimal(rdr.GetOrdinal("total"));
                            prod.descontoExclusivo = (rdr.GetDecimal(rdr.GetOrdinal("descExclusivo")) > 0);
                            // Any tipo other than 1 marks the item as cancelled.
                            prod.cancelado = !(rdr.GetInt32(rdr.GetOrdinal("tipo")) == 1);

                            venda.produtos.Add(prod);
                        }
                    }
                }

                condicao = "fin.cupom = '" + p.Cupom.ToString("000000") + "' and fin.caixa = '" + p.Caixa.ToString("000") + "' and fin.data = '" + p.Data.ToString("yyyy-MM-dd") + "' ";

                // The surcharge is a literal 0 for every payment row.
                sql = "select fin.descricao, fin.valorliq, fin.desconto, 0 as acrescimo";
                // The table name is built from the store number padded to three digits and p.Data
                // formatted as yyMM. For store 5 this is log005fin followed by the two-digit year
                // and month.
                sql += " from log" + p.Filial.ToString("000") + "fin" + p.Data.ToString("yyMM") +"  fin ";
                sql += " where " + condicao;

                using (IDbConnection conn = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                {
                    using (IDataReader rdr = DBHelper.RecuperaReader(sql, conn, -1, CommandBehavior.Default))
                    {
                        while (rdr.Read())
                        {
                            Finalizadoras finalizadoras = new Finalizadoras();
                            finalizadoras.descricao = rdr.GetString(rdr.GetOrdinal("descricao"));
                            finalizadoras.total = rdr.GetDecimal(rdr.GetOrdinal("valorliq"));
                            finalizadoras.desconto = rdr.GetDecimal(rdr.GetOrdinal("desconto"));
                            finalizadoras.acrescimo = rdr.GetDecimal(rdr.GetOrdinal("acrescimo"));

                            venda.finalizadoras.Add(finalizadoras);
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                // On failure the method rethrows, so the caller never receives a partly filled
                // payload.
                venda = null;
                throw;
            }

            return venda;
        }

        /// <summary>
        /// Default window from one month ago to now. The long store code is narrowed to int.
        /// </summary>
        public static List<EnvioVendas> VendasPendentes(long empresa, TipoCupom tipoCupom)
        {
            try
            {
                DateTime _initialDate = DateTime.Now.AddMonths(-1);
                DateTime _finalDate = DateTime.Now;

                return VendasPendentes((int)empresa, tipoCupom, _initialDate, _finalDate, "");
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        /// <summary>
        /// Default window from one month ago to now, which VendasCanceladas widens to whole months.
        /// </summary>
        public static List<EnvioVendas> VendasCanceladas(long empresa, TipoCupom tipoCupom)
        {
            try
            {
                DateTime _initialDate = DateTime.Now.AddMonths(-1);
                DateTime _finalDate = DateTime.Now;

                return VendasCanceladas(empresa, tipoCupom, _initialDate, _finalDate, "");
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        /// <summary>
        /// Builds the joined log table for the period and then lists the distinct receipt keys
        /// still to send. Returns an empty list when no table is produced. The table is registered
        /// in listaTabelasLog, so the caller's batch drops it later.
        /// </summary>
        public static List<EnvioVendas> VendasPendentes(int empresa, TipoCupom tipoCupom, DateTime initialDate, DateTime finalDate, string filter)
        {
            try
            {

                List<EnvioVendas> pendentes = new List<EnvioVendas>();

                string append = ((tipoCupom == TipoCupom.CupomCancelado) ? "me.tipo = 2" : "me.consumidor <> ''");                
                append += filter;
                // The joined table is built with the receipt condition only, before the
                // epromo_logs condition is added, because that condition uses the alias log, which
                // exists only in the query below.
                string logTable = Venda.JuntarTodasDoPeriodoCompleto(initialDate, finalDate, empresa, append);
                // A sale is pending when it has no log row, has an error row that is not a
                // cancellation, or has the reprocessing flag set. A cancellation is pending when
                // its row is not a cancellation yet or shows an error.
                append += ((tipoCupom == TipoCupom.CupomCancelado) ? " and (log.cancelamento = 0 or log.possui_erro = 1) " : " and (log.id is null or (log.possui_erro = 1 and log.cancelamento = 0) or (log.reprocessamento = 1))");

                if (!String.IsNullOrEmpty(logTable))
                {
                    listaTabelasLog.Add(logTable);

                    string sql = "select me.cupom, me.caixa, me.data ";
                    sql += " from " + logTable + " me ";
                    sql += " left join epromo_logs log on log.loja = me.loja and log.caixa = me.caixa and log.cupom = me.cupom and log.data = me.data";
                    // Only lines with a positive quantity are considered.
                    sql += " where me.quant > 0 ";
                    if (!String.IsNullOrEmpty(append))
                    {
                        sql += " and " + append + " ";
                    }
                    sql += " group by me.cupom, me.caixa, me.data order by me.data, me.caixa, me.cupom";

                    using (IDbConnection conn = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                    {
                        using (IDataReader rdr = DBHelper.RecuperaReader(sql, conn, -1, CommandBehavior.Default))
                        {
                            while (rdr.Read())
                            {
                                EnvioVendas e = new EnvioVendas();
                                e.Filial = empresa;
                                // caixa and cupom are read as text and converted, so '007' becomes
                                // 7.
                                e.Caixa = Convert.ToInt32(rdr.GetString(rdr.GetOrdinal("caixa")));
                                e.Data = rdr.GetDateTime(rdr.GetOrdinal("data"));
                                e.Cupom = Convert.ToInt32(rdr.GetString(rdr.GetOrdinal("cupom")));
                                e.TabelaLog = logTable;
                                e.Cancelamento = !(tipoCupom == TipoCupom.Efetivo);
                                e.Reprocessamento = false;

                                pendentes.Add(e);
                            }
                        }
                    }
                }
                
                return pendentes;
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        /// <summary>
        /// Lists cancelled receipts (logcancel tipo 6) that already have an epromo_logs row not yet
        /// recorded as a successful cancellation. The filter is appended raw after the where clause
        /// and needs its own leading " and ". TabelaLog is not set on these entries.
        /// </summary>
        public static List<EnvioVendas> VendasCanceladas(long empresa, TipoCupom tipoCupom, DateTime initialDate, DateTime finalDate, string filter)
        {
            try
            {

                List<EnvioVendas> pendentes = new List<EnvioVendas>();

                // The window is widened to whole months: the start moves to day 1, and the end
                // moves to the last day of its month, so in a leap year February ends on the 29th.
                DateTime _startDate = new DateTime(initialDate.Year, initialDate.Month, 1);
                DateTime _endDate = new DateTime(finalDate.Year, finalDate.Month, DateTime.DaysInMonth(finalDate.Year, finalDate.Month));

                string sql = "select me.cupom, me.data, me.empresa, me.caixa ";
                sql += " from logcancel me ";
                sql += " inner join epromo_logs b on me.cupom = b.cupom and me.data = b.data and me.caixa = b.caixa and me.empresa = b.loja";
                sql += string.Format(" where (b.cancelamento = 0 or (b.cancelamento = 1 and b.possui_erro = 1) )and me.tipo = 6 and me.empresa = {0} and me.data between '{1}' and '{2}' ", empresa, _startDate.Date.ToString("yyyy-MM-dd"), _endDate.Date.ToString("yyyy-MM-dd"));
                if (!String.IsNullOrEmpty(filter))
                {
                    sql += filter;
                }
                sql += " group by me.cupom, me.caixa, me.data order by me.data, me.caixa, me.cupom";

                using (IDbConnection conn = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                {
                    using (IDataReader rdr = DBHelper.RecuperaReader(sql, conn, -1, CommandBehavior.Default))
                    {
                        while (rdr.Read())
                        {
                            EnvioVendas e = new EnvioVendas();
                            e.Caixa = rdr.GetInt32(rdr.GetOrdinal("caixa"));
                            e.Data = rdr.GetDateTime(rdr.GetOrdinal("data"));
                            e.Cupom = rdr.GetInt32(rdr.GetOrdinal("cupom"));
                            e.Filial = rdr.GetInt32(rdr.GetOrdinal("empresa"));
                            e.Cancelamento = true;
                            e.Reprocessamento = false;
                            pendentes.Add(e);
                        }
                    }
                }

                return pendentes;
            }
            catch (Exception ex)
            {
                throw;
            }
        }
        /// <summary>
        /// Lists the distinct receipt keys in epromo_logs that match the filter. The filter is
        /// joined with " and " here. All entries are flagged as cancellation and reprocessing, so
        /// ProcessarExclusao deletes them.
        /// </summary>
        public static List<EnvioVendas> ListaReenvioVendas(string filter)
        {
            try
            {
                List<EnvioVendas> lista = new List<EnvioVendas>();

                string sql = "select a.cupom, a.data, a.loja, a.caixa ";
                sql += " from epromo_logs a ";
                sql += " where a.id > 0";
                if (!String.IsNullOrEmpty(filter))
                {
                    sql += " and " + filter + " ";
                }
                sql += " group by a.cupom, a.caixa, a.data, a.loja order by a.data, a.caixa, a.cupom, a.loja";
                using (IDbConnection conn = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                {
                    using (IDataReader rdr = DBHelper.RecuperaReader(sql, conn, -1, CommandBehavior.Default))
                    {
                        while (rdr.Read())
                        {
                            string caixa = rdr.GetString(rdr.GetOrdinal("caixa"));
                            string cupom = rdr.GetString(rdr.GetOrdinal("cupom"));

                            EnvioVendas e = new EnvioVendas();

                            // An empty caixa or cupom leaves the field at 0 instead of failing the
                            // conversion.
                            if (!string.IsNullOrEmpty(caixa)) e.Caixa = Convert.ToInt32(caixa);
                            if (!string.IsNullOrEmpty(cupom)) e.Cupom = Convert.ToInt32(cupom);

                            e.Data = rdr.GetDateTime(rdr.GetOrdinal("data"));
                            e.Filial = rdr.GetInt32(rdr.GetOrdinal("loja"));
                            e.Cancelamento = true;
                            e.Reprocessamento = true;
                            lista.Add(e);
                        }
                    }
                }

                return lista;
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        /// <summary>
        /// Drops each named table and then clears the list, so the same name is not dropped twice.
        /// If a drop throws, the list is not cleared and the names stay for a later call.
        /// </summary>
        private static void ExcluirTabelasTemporarias(List<string> lista)
        {
            try
            {

                lista.ForEach(name =>
                {
                    Util.ExcluirCopiaTabela(name);
                });
                lista.Clear();

            }
            catch (Exception ex)
            {
                throw;
            }
        }
    }
}
