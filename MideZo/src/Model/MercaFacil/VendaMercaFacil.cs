/*
 * Finds point-of-sale coupons that are not yet in `mercafacil_logs_venda`, or that were logged
 * with an error, and builds a MercaFacil coupon payload for each one from the sales, discount,
 * product and payment tables. It then posts the payloads one per request or in compressed batches,
 * and logs every response. `VendasPendentes` builds a joined sales table, records its name in the
 * shared `listaTabelasLog`, and renames it to `mercafacil_venda_pendente`; each pending row keeps
 * that name in `TabelaLog` for `GerarVenda`. Callers first create an es1p copy with
 * `ProdutoCurvaABC.CriarCopiaEs1P`, then process the rows, and finally add the copy to the list so
 * `ExcluirTabelasTemporarias` drops every listed table. `Exportar` blanks old successful log
 * bodies and sends either a history window or today's sales for one branch.
 */
namespace MideZo.Model.MercaFacil
{
    using System;
    using System.Collections.Generic;
    using System.Net.Http;
    using System.Text;
    using ZenriVan.DatabaseLoggers;
    using MideZo.Interfaces.Mercafacil;
    using LinearMonitorCommons;
    using LinearMonitorCommons.DB;
    using LinearMonitorCommons.Model;
    using Newtonsoft.Json;
    using EvneNex.DB;

    public class VendaMercaFacil : BaseModel, IExportacaoVendaService, IExportacao
    {
        /// <summary>
        /// Static list of temporary table names, shared by every call in the process. Tables are
        /// added as they are created and removed all at once by `ExcluirTabelasTemporarias`, which
        /// also clears the list.
        /// </summary>
        private static List<string> listaTabelasLog = new List<string>();

        public DateTime Data { get; set; }

        public string Hora { get; set; }

        public string Json { get; set; }

        public int Filial { get; set; }

        public int Caixa { get; set; }

        public int Cupom { get; set; }

        /// <summary>
        /// Name of the table the pending row was read from. `GerarVenda` queries this table, so it
        /// must still exist when the payload is built.
        /// </summary>
        public string TabelaLog { get; set; }

        /// <summary>
        /// True whenever the row was queried with a coupon type other than `TipoCupom.Efetivo`.
        /// </summary>
        public bool Cancelamento { get; set; }

        /// <summary>
        /// Sends the last month's pending effective coupons of every company with stock movement,
        /// in batches. Unlike the other senders, it swallows any exception and returns false.
        /// </summary>
        public static bool EnviarVendaLote()
        {
            try
            {
                var copiaEs1p = ProdutoCurvaABC.CriarCopiaEs1P();

                foreach (var emp in Empresa.TodasComMovimentoEstoque())
                {
                    // Each call to `VendasPendentes` drops and replaces
                    // `mercafacil_venda_pendente`, so one company's rows must be sent before the
                    // next company's rows are queried, as this loop does.
                    ProcessarEnvioVendasLote(VendasPendentes(emp.Codigo, TipoCupom.Efetivo), copiaEs1p);
                }

                // The es1p copy is registered only after the loop so that it stays available to
                // `GerarVenda` for every company.
                listaTabelasLog.Add(copiaEs1p);

                ExcluirTabelasTemporarias(listaTabelasLog);

                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Batch variant for explicit branch codes, period and extra SQL filter. Exceptions are
        /// rethrown to the caller instead of turned into false.
        /// </summary>
        public static bool EnviarVendaLote(List<string> filiais, DateTime initialDate, DateTime finalDate, string filter)
        {
            try
            {
                var copiaEs1p = ProdutoCurvaABC.CriarCopiaEs1P();

                filiais.ForEach(emp =>
                {
                    // A failed parse leaves `filial` at 0, so non-numeric codes and codes of zero
                    // or below are skipped.
                    int.TryParse(emp, out int filial);
                    if (filial > 0)
                    {
                        ProcessarEnvioVendasLote(VendasPendentes(filial, TipoCupom.Efetivo, initialDate, finalDate, filter), copiaEs1p);
                    }
                });
                listaTabelasLog.Add(copiaEs1p);
                ExcluirTabelasTemporarias(listaTabelasLog);

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Sends the last month's pending effective coupons of every company, one HTTP request per
        /// coupon; any exception yields false.
        /// </summary>
        public static bool EnviarVenda()
        {
            try
            {
                // Dropped before the run so no table left by an earlier run is reused, and dropped
                // again at the end to remove the renamed table.
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("drop table if exists mercafacil_venda_pendente");
                var copiaEs1p = ProdutoCurvaABC.CriarCopiaEs1P();

                foreach (var emp in Empresa.TodasComMovimentoEstoque())
                {
                    foreach (var venda in VendasPendentes(emp.Codigo, TipoCupom.Efetivo))
                    {
                        ProcessarEnvioVendas(venda, copiaEs1p);
                    }
                }

                listaTabelasLog.Add(copiaEs1p);

                ExcluirTabelasTemporarias(listaTabelasLog);

                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("drop table if exists mercafacil_venda_pendente");
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Two-level send for a branch list. The five-argument `VendasPendentes` groups by date
        /// only, so it returns one row per sale date and creates `mercafacil_venda_pendente`. For
        /// each date, a second query reuses that table through `tabLogJaCriada`, uses the default
        /// per-coupon grouping, and sends each coupon separately.
        /// </summary>
        public static bool EnviarVenda(List<string> filiais, DateTime initialDate, DateTime finalDate, string filter)
        {
            try
            {
                var copiaEs1p = ProdutoCurvaABC.CriarCopiaEs1P();

                filiais.ForEach(emp =>
                {
                    int.TryParse(emp, out int filial);
                    if (filial > 0)
                    {
                        foreach (var data in VendasPendentes(filial, TipoCupom.Efetivo, initialDate, finalDate, filter))
                        {
                            // This date condition replaces the caller's filter for the inner query
                            // rather than being appended to it; the date bounds were already
                            // applied when the table was built.
                            var filtroData = " and me.data = '" + data.Data.ToString("yyyy-MM-dd") + "'";

                            foreach (var venda in VendasPendentes(filial, TipoCupom.Efetivo, initialDate, finalDate, filtroData, tabLogJaCriada: data.TabelaLog))
                            {
                                ProcessarEnvioVendas(venda, copiaEs1p);
                            }
                        }
                    }
                });
                listaTabelasLog.Add(copiaEs1p);

                ExcluirTabelasTemporarias(listaTabelasLog);

                return true;

            }
            catch (Exception)
            {
                throw;
            }

        }

        /// <summary>
        /// Sends a caller-supplied list with its own es1p copy, which it drops afterwards;
        /// `listaTabelasLog` is left untouched.
        /// </summary>
        public static bool ProcessarEnvioVendas(List<VendaMercaFacil> pendentes)
        {
            try
            {
                var copiaEs1p = ProdutoCurvaABC.CriarCopiaEs1P();

                foreach (var pendente in pendentes)
                {
                    ProcessarEnvioVendas(pendente, copiaEs1p);
                }

                ExcluirTabelasTemporarias(new List<string> { copiaEs1p });

                return true;
            }
            catch (Exception)
            {

                throw;
            }
        }

        /// <summary>
        /// Builds and posts a single coupon to the `VENDAREALIZADA` endpoint under the row's
        /// branch. The request is logged twice: in the HTTP log with the raw body, and in the sale
        /// log with the coupon and the body.
        /// </summary>
        public static bool ProcessarEnvioVendas(VendaMercaFacil p, string copiaEs1p)
        {
            try
            {
                var integracaoMercaFacil = new Integracao(Integracao.IdIntegracao.MercaFacil);
                var venda = GerarVenda(p, copiaEs1p);
                // Nothing is posted when no payload was built; the method still returns true.
                if (venda != null)
                {
                    var url = integracaoMercaFacil.BaseUrl + EndPoint.VENDAREALIZADA;
                    var dados = JsonConvert.SerializeObject(venda);
                    var resposta = Http.Post(url, dados, p.Filial);

                    LogHttp.RegistrarLogEnvio(resposta, dados, LogHttp.IntegracaoMercaFacil.VendaRealizada);

                    VendaMercaFacilLog.RegistrarLogEnvio(resposta, venda, dados);
                }

                return true;
            }
            catch (Exception)
            {

                throw;
            }
        }

        /// <summary>
        /// Splits the coupons into batches whose compressed JSON stays near 10485760 bytes and
        /// posts each batch to `VENDAREALIZADALISTA`.
        /// </summary>
        public static bool ProcessarEnvioVendasLote(List<VendaMercaFacil> pendentes, string copiaEs1p)
        {
            try
            {
                var cuponsToString = "";
                var integracaoMercaFacil = new Integracao(Integracao.IdIntegracao.MercaFacil);
                List<CouponMercaFacil> cuponsToSend = new List<CouponMercaFacil>();
                List<List<CouponMercaFacil>> cuponsSpliteds = new List<List<CouponMercaFacil>>();
                int i = 0;

                foreach (var p in pendentes)
                {
                    i++;
                    // The size is measured on the list before the current coupon is added. A batch
                    // therefore closes only once it has already reached the limit, and the coupon
                    // that triggered the check starts the next batch.
                    cuponsToString = Util.CompressJSON(JsonConvert.SerializeObject(cuponsToSend));
                    if (Encoding.ASCII.GetByteCount(cuponsToString) < 10485760)
                    {
                        cuponsToSend.Add(GerarVenda(p, copiaEs1p));
                    }
                    else
                    {
                        cuponsSpliteds.Add(cuponsToSend);
                        cuponsToSend = new List<CouponMercaFacil>();
                        cuponsToSend.Add(GerarVenda(p, copiaEs1p));
                    }
                }
                // The last, partly filled batch is kept here; an empty input produces no batches,
                // so `pendentes[0]` below is never read.
                if (cuponsToSend.Count > 0)
                {
                    cuponsSpliteds.Add(cuponsToSend);
                }

                i = 0;
                foreach (var list in cuponsSpliteds)
                {
                    i++;
                    cuponsToString = Util.CompressJSON(JsonConvert.SerializeObject(list));
                    var url = integracaoMercaFacil.BaseUrl + EndPoint.VENDAREALIZADALISTA;
                    // Each batch is posted under the first row's branch; when called from the
                    // `EnviarVendaLote` methods, all rows come from a single branch.
                    var resposta = Http.Post(url, cuponsToString, pendentes[0].Filial);
                    LogHttp.RegistrarLogEnvio(resposta, cuponsToString, LogHttp.IntegracaoMercaFacil.VendaRealizadaLote);

                    foreach (CouponMercaFacil cp in list)
                    {
                        // Every coupon in the batch gets its own sale-log entry with the shared
                        // response. The body is passed empty because the request carried the whole
                        // compressed batch.
                        VendaMercaFacilLog.RegistrarLogEnvio(resposta, cp, "");
                    }
                }
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Default window runs from one month ago to now, with no extra filter and one result row
        /// per coupon.
        /// </summary>
        public static List<VendaMercaFacil> VendasPendentes(long empresa, TipoCupom tipoCupom)
        {
            try
            {
                var initialDate = DateTime.Now.AddMonths(-1);
                var finalDate = DateTime.Now;

                return VendasPendentes(empresa, tipoCupom, initialDate, finalDate, "", "", "");
            }
            catch (Exception)
            {

                throw;
            }
        }

        /// <summary>
        /// Always queries `TipoCupom.Efetivo`, whatever `tipoCupom` is, and groups by `me.data`
        /// only, giving one row per sale date.
        /// </summary>
        public static List<VendaMercaFacil> VendasPendentes(long empresa, TipoCupom tipoCupom, DateTime initialDate, DateTime finalDate, string filter)
        {
            return VendasPendentes(empresa, TipoCupom.Efetivo, initialDate, finalDate, filter, " group by me.data order by me.data ", "");
        }

        /// <summary>
        /// Returns pending coupon keys of one company. If `tabLogJaCriada` is empty, it first
        /// builds the period's joined sales table; otherwise it queries the given table directly.
        /// </summary>
        public static List<VendaMercaFacil> VendasPendentes(long empresa, TipoCupom tipoCupom, DateTime initialDate, DateTime finalDate, string filter, string grupoSql = "", string tabLogJaCriada = "")
        {
            try
            {
                var lista = new List<VendaMercaFacil>();

                // Cancelled coupons are rows with `tipo` 2 and all others `tipo` 1. The caller's
                // filter is appended verbatim, so it must begin with " and ".
                string strTipoCupom = tipoCupom == TipoCupom.CupomCancelado ? "me.tipo = 2" : "me.tipo = 1";
                strTipoCupom += filter;

                var strTabLog = tabLogJaCriada;

                if (string.IsNullOrEmpty(tabLogJaCriada))
                {
                    // The original name is registered for cleanup before the rename. The fixed
                    // name means only one pending table exists at a time, and a later call
                    // replaces it.
                    strTabLog = Venda.JuntarTodasDoPeriodoCompleto(initialDate, finalDate, empresa, strTipoCupom);
                    listaTabelasLog.Add(strTabLog);

                    EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("drop table if exists mercafacil_venda_pendente");
                    EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("rename table " + strTabLog + " to mercafacil_venda_pendente");

                    strTabLog = "mercafacil_venda_pendente";
                }

                // Appended only after the table is built, because these conditions refer to the
                // `mercafacil_logs_venda` join in the query below. Effective coupons qualify when
                // never logged, or when logged with an error and not as a cancellation.
                strTipoCupom += tipoCupom == TipoCupom.CupomCancelado ? " and (log.cancelamento = 0 or log.possui_erro = 1) " : " and (log.id is null or (log.possui_erro = 1 and log.cancelamento = 0))";

                if (!string.IsNullOrEmpty(strTabLog))
                {
                    string sql = "select me.cupom, me.caixa, me.data ";
                    sql += " from " + strTabLog + " me ";
                    sql += " left join mercafacil_logs_venda log on log.loja = me.loja and log.caixa = me.caixa and log.cupom = me.cupom and log.data = me.data";
                    // Only rows with a positive quantity are considered.
                    sql += " where me.quant > 0 ";
                    if (!string.IsNullOrEmpty(strTipoCupom))
                    {
                        sql += " and " + strTipoCupom + " ";
                    }

                    // Without an explicit grouping, each result row is one coupon, identified by
                    // coupon number, register (`caixa`) and date.
                    if (string.IsNullOrEmpty(grupoSql))
                    {
                        sql += " group by me.cupom, me.caixa, me.data order by me.data, me.caixa, me.cupom";
                    }
                    else
                    {
                        sql += " " + grupoSql;
                    }

                    using (var conexao = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
                    using (var reader = LinearMonitorCommons.DB.DBHelper.RecuperaReader(sql, conexao, 60000))
                    {
                        while (reader.Read())
                        {
                            var registro = new VendaMercaFacil();
                            // `caixa` and `cupom` are read as strings and converted to int, so
                            // leading zeros are dropped here and added back by the padding in
                            // `GerarVenda`.
                            var caixa = (string)EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "caixa");
                            var cupom = (string)EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "cupom");


                            registro.Caixa = Convert.ToInt32(caixa);
                            registro.Cupom = Convert.ToInt32(cupom);
                            registro.Data = reader.GetDateTime(reader.GetOrdinal("data"));
                            // The branch comes from the `empresa` argument, not from the row.
                            registro.Filial = (int)empresa;

                            registro.TabelaLog = strTabLog;
                            registro.Cancelamento = tipoCupom != TipoCupom.Efetivo;

                            lista.Add(registro);
                        }
                    }
                }

                return lista;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Drops each listed table through `Util.ExcluirCopiaTabela`, then clears the list so the
        /// same names are not processed again.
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
            catch (Exception)
            {

                throw;
            }
        }

        /// <summary>
        /// Builds one coupon payload in three queries: a header with totals and client, the sale
        /// items, and the payments. Any failure propagates, so the caller never receives a partly
        /// built coupon.
        /// </summary>
        private static CouponMercaFacil GerarVenda(VendaMercaFacil p, string copiaEs1p)
        {
            var venda = new CouponMercaFacil();
            var auxiliar = new loyalty_response();
            decimal desconto = 0;

            try
            {
                // Coupon and register are zero-padded to match the stored text keys; for example,
                // `cupom` 123 and `caixa` 5 become '000123' and '005'.
                string strWhere = "cupom = '" + p.Cupom.ToString("000000") + "' and caixa = '" + p.Caixa.ToString("000") + "' and data = '" + p.Data.ToString("yyyy-MM-dd") + "' ";
                string sql = "select me.consumidor, me.data, me.hora, me.operador, ";
                // The header carries three subtotals: `total` and `totaldesconto` from the `tipo`
                // 1 rows of the sales table, and the `tipo` 8 discounts in `logdesconto` for the
                // branch.
                sql += "(select coalesce(sum(total),0) as total from " + p.TabelaLog + " where " + strWhere + " and tipo = 1 ) as total,";
                sql += "(select coalesce(sum(desconto),0) as totaldesconto from " + p.TabelaLog + " where " + strWhere + " and tipo = 1 ) as totaldesconto,";
                sql += "(select coalesce(sum(vlr_desconto),0) as desconto from logdesconto where " + strWhere + " and tipo = 8 and empresa = " + p.Filial + " ) as totalDescontoMercaFacil";
                sql += " from " + p.TabelaLog + " me where " + strWhere + " group by me.cupom, me.caixa, me.data";
                using (var conexao = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
                using (var reader = LinearMonitorCommons.DB.DBHelper.RecuperaReader(sql, conexao))
                {
                    while (reader.Read())
                    {
                        venda.ClientId = reader.GetString(reader.GetOrdinal("consumidor"));
                        venda.OperatorId = reader.GetString(reader.GetOrdinal("operador"));
                        venda.Date = reader.GetDateTime(reader.GetOrdinal("data")).ToString("yyyy-MM-dd");
                        venda.Time = reader.GetString(reader.GetOrdinal("hora"));
                        // The coupon id is unpadded; branch 3, coupon 123 and register 5 give
                        // "3|123|5|" followed by the sale date.
                        venda.Coupon = $"{p.Filial}|{p.Cupom}|{p.Caixa}|{p.Data.ToString("yyyy-MM-dd")}";
                        venda.TotalValue = reader.GetDecimal(reader.GetOrdinal("total"));
                        // For example, a total of 100.00 with 7.50 of discount gives 92.50.
                        venda.TotalValueWithDiscount = venda.TotalValue - reader.GetDecimal(reader.GetOrdinal("totaldesconto"));

                        desconto = reader.GetDecimal(reader.GetOrdinal("totalDescontoMercaFacil"));
                    }
                }

                // The client is checked against MercaFacil only when the sale has no MercaFacil
                // discount, and is cleared if the check fails. `Substring(3)` skips the first
                // three characters and requires a client id of at least that length.
                if (desconto == decimal.Zero)
                {
                    if (venda.ClientId != "" && !auxiliar.ValidarClienteMercaFacil(venda.ClientId.Substring(3), p.Filial))
                    {
                        venda.ClientId = "";
                    }
                }

                //filtro + atualizado
                strWhere = $"me.cupom = '{p.Cupom.ToString("000000")}' and me.caixa = '{p.Caixa.ToString("000")}' and me.data = '{p.Data.ToString("yyyy-MM-dd")}' and me.loja = {p.Filial}";

                // Product name and barcode fall back to fixed text and to `me.codbusca` when the
                // es1p copy has no match; the category falls back to fixed text when no family row
                // is found.
                sql = "select coalesce(es1p_rel.es1_desc, 'Produto Não Cadastrado') as es1_desc, coalesce(es1p_rel.es1_codbarra, me.codbusca) as es1_codbarra, me.codprod, me.quant, me.prunit, me.desconto, me.total, coalesce(log.vlr_desconto,0) as descExclusivo, coalesce(sf.tab_desc, 'Familia Não cadastrada') as category_branch";
                // A product can match either by code or by barcode; grouping by item below keeps
                // one row per sale item even if both conditions match.
                sql += " from " + p.TabelaLog + " me left join " + copiaEs1p + " es1p_rel on (es1p_rel.es1_cod = me.codprod or es1p_rel.es1_codbarra = me.codbusca) ";
                sql += " left join logdesconto log on log.cupom = me.cupom and log.caixa = me.caixa and log.data = me.data and log.item = me.item and log.tipo = 8 and log.empresa = me.loja ";
                sql += " left join st_familia sf on es1p_rel.es1_familia = sf.tab_cod ";
                sql += " where " + strWhere;
                sql += " group by me.cupom, me.caixa, me.data, me.loja, me.item order by me.cupom, me.caixa, me.data, me.loja, me.item ";

                using (var conexao = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
                using (var reader = LinearMonitorCommons.DB.DBHelper.RecuperaReader(sql, conexao))
                {
                    while (reader.Read())
                    {
                        var item = new ItemsMercaFacil();

                        var categoryId = new List<string>();

                        // The category list holds at most one entry, the family description.
                        if (!reader.IsDBNull(reader.GetOrdinal("category_branch")))
                        {
                            categoryId.Add(reader.GetString(reader.GetOrdinal("category_branch")));
                        }

                        item.ProductName = reader.GetString(reader.GetOrdinal("es1_desc"));
                        // The SKU is the product code, read as an Int32 and turned into text.
                        item.Sku = Convert.ToString(reader.GetInt32(reader.GetOrdinal("codprod")));
                        item.Ean = reader.GetString(reader.GetOrdinal("es1_codbarra"));


                        item.Quantity = reader.GetDecimal(reader.GetOrdinal("quant"));
                        item.UnitValue = reader.GetDecimal(reader.GetOrdinal("prunit"));
                        item.TotalValue = reader.GetDecimal(reader.GetOrdinal("total"));
                        // Item net value is the line total minus the line discount from the sales
                        // table.
                        item.TotalValueWithDiscount = item.TotalValue - reader.GetDecimal(reader.GetOrdinal("desconto"));
                        item.CategoryBranch = categoryId;

                        venda.Items.Add(item);
                    }
                }

                //pagamentos
                strWhere = "fin.cupom = '" + p.Cupom.ToString("000000") + "' and fin.caixa = '" + p.Caixa.ToString("000") + "' and fin.data = '" + p.Data.ToString("yyyy-MM-dd") + "' ";
                // Payment codes 1, 3 and 4 map to cash, credit and debit; every other code is sent
                // as "other".
                sql = "select fin.valorliq, case when f.codmpsatnfce = 1 then 'cash' when f.codmpsatnfce = 3 then 'credit' when f.codmpsatnfce = 4 then 'debit' else 'other' end as payment_form";
                // The payments table is chosen per branch and month. Branch 7 gives "log007fin"
                // followed by the two-digit year and month of the sale.
                sql += " from log" + p.Filial.ToString("000") + "fin" + p.Data.ToString("yyMM") + "  fin ";
                // Codes are left-padded to two characters to match fin.codigo. The branch's own row
                // is used, and the empresa 99 row only when the branch has none.
                sql += string.Format(" inner join finalizadoras f on lpad(f.codigo, 2,'0') = fin.codigo and (f.empresa = {0} or (f.empresa = 99 and not exists (select 1 from finalizadoras f2 where f2.codigo = f.codigo and f2.empresa = {0})))", p.Filial);
                sql += " where " + strWhere;
                using (var conexao = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
                using (var reader = LinearMonitorCommons.DB.DBHelper.RecuperaReader(sql, conexao))
                {
                    while (reader.Read())
                    {
                        var pagamento = new PaymentsMercaFacil();
                        pagamento.PaymentForm = reader.GetString(reader.GetOrdinal("payment_form"));
                        pagamento.Amount = reader.GetDecimal(reader.GetOrdinal("valorliq"));
                        // Every payment is reported with a single installment.
                        pagamento.Instalments = 1;

                        venda.Payments.Add(pagamento);
                    }
                }

            }
            catch (Exception)
            {
                venda = null;
                throw;
            }

            return venda;
        }

        /// <summary>
        /// Runs one export cycle for a branch and always returns true; exceptions from
        /// `EnviarVenda` propagate to the caller.
        /// </summary>
        public bool Exportar(Integracao integracao, MelroNiaMonitorRealTimeLogger realTimeLogger)
        {
            var dataComparacaoRegistro = DateTime.Now.AddDays(-5);
            // Successful (200) log rows older than five days keep their row, but their url, json
            // and response message are blanked.
            EvneNex.DB.DBHelper.ExecutaInstrucaoSQL($"update mercafacil_logs_http SET mercafacil_logs_http.url = '', mercafacil_logs_http.json = '', mercafacil_logs_http.mensagem_retorno = '' WHERE mercafacil_logs_http.codigo_retorno = 200 AND DATA_REQUISICAO < '{dataComparacaoRegistro.ToString("yyyy-MM-dd")}';");

            dataComparacaoRegistro = DateTime.Now.AddDays(-5);
            EvneNex.DB.DBHelper.ExecutaInstrucaoSQL($"update mercafacil_logs_venda SET mercafacil_logs_venda.url = '', mercafacil_logs_venda.json = '', mercafacil_logs_venda.mensagem_retorno = '' WHERE mercafacil_logs_venda.codigo_retorno = 200 AND DATA_REQUISICAO < '{dataComparacaoRegistro.ToString("yyyy-MM-dd")}';");

            // When `Observacao` holds a number, the sales of that many past days are resent. For
            // example, "30" covers from thirty days ago up to now.
            if (Integracao.MercaFacilConfigurado(integracao.Filial))
            {
                if (int.TryParse(integracao.Observacao, out int qtdDias))
                {
                    var iQtdDias = int.Parse(integracao.Observacao);
                    var emps = new List<string>();
                    emps.Add(integracao.Filial.ToString());

                    var reenvioDataInicial = DateTime.Now.AddDays(-iQtdDias);
                    var reenvioDataFinal = DateTime.Now;

                    var reenvioFiltro = $@" and me.data between '{reenvioDataInicial.FormataData()}' and '{reenvioDataFinal.FormataData()}'";

                    if (VendaMercaFacil.EnviarVenda(emps, reenvioDataInicial, reenvioDataFinal, reenvioFiltro))
                    {
                        // Replacing the number with a status text means the next run fails the
                        // parse and only sends the current day.
                        integracao.Observacao = "Enviado de Historico de Vendas com Sucesso";
                        integracao.Gravar();
                    }
                }
                else
                {
                    var emps = new List<string>();
                    emps.Add(integracao.Filial.ToString());

                    var reenvioDataInicial = DateTime.Now;
                    var reenvioDataFinal = DateTime.Now;

                    // Both bounds are the current moment, so the filter covers only today's sales,
                    // as far as `FormataData` yields the date part.
                    var reenvioFiltro = $@" and me.data between '{reenvioDataInicial.FormataData()}' and '{reenvioDataFinal.FormataData()}'";

                    // The result is ignored here; unlike the history branch, nothing is written
                    // back to the integration.
                    VendaMercaFacil.EnviarVenda(emps, reenvioDataInicial, reenvioDataFinal, reenvioFiltro);
                }
            }

            return true;
        }
    }
}
