/*
 * Reports cancelled sale coupons to MercaFacil. When the given branch is configured, Exportar runs
 * DeletarVenda, which walks every company with stock movement and not just that branch. For each
 * company it queries the cancelled coupons of the previous and current calendar months and hands
 * each one to ProcessarExclusao. That method builds a coupon key, posts it to the cancelled-sale
 * endpoint, and records the response both in the HTTP log and in the sale log.
 */
using ZenriVan.DatabaseLoggers;
using MideZo.Interfaces.Mercafacil;
using LinearMonitorCommons.DB;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using EvneNex.DB;

namespace MideZo.Model.MercaFacil
{
    class VendaCanceladaMercaFacil : IExportacaoVendaCanceladaService
    {
        public bool Exportar(Integracao integracao, MelroNiaMonitorRealTimeLogger realTimeLogger)
        {
            if (Integracao.MercaFacilConfigurado(integracao.Filial))
            {
                DeletarVenda();
            }
            return true;
        }

        public static bool DeletarVenda()
        {
            try
            {
                var empresas = Empresa.TodasComMovimentoEstoque();
                foreach (var empresa in empresas)
                {
                    // This calls the one-month overload, so each company is queried for roughly
                    // its last two calendar months.
                    var vendaCanceladas = VendasCanceladas(empresa.Codigo, TipoCupom.CupomCancelado);
                    foreach (var venda in vendaCanceladas)
                    {
                        ProcessarExclusao(venda);
                    }
                }
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static List<VendaMercaFacil> VendasCanceladas(long empresa, TipoCupom tipoCupom)
        {
            try
            {
                // The start is one month back from now. The five-argument overload then widens
                // both ends to whole months. If today is the 15th of month M, the range runs from
                // the 1st of M-1 to the last day of M.
                var initialDate = DateTime.Now.AddMonths(-1);
                var finalDate = DateTime.Now;

                return VendasCanceladas(empresa, tipoCupom, initialDate, finalDate, "");
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static bool ProcessarExclusao(VendaMercaFacil p)
        {
            try
            {
                // The base URL for the post comes from a MercaFacil Integracao built for each
                // coupon.
                var integracao = new Integracao(Integracao.IdIntegracao.MercaFacil);
                var coupon = GerarCancelamento(p);

                // VendasCanceladas sets Cancelamento to true on every row it returns. Whether a
                // post happens therefore rests on the coupon being built.
                if (p.Cancelamento && coupon != null)
                {
                    var url = integracao.BaseUrl + EndPoint.VENDACANCELADA;
                    var json = JsonConvert.SerializeObject(coupon);
                    var response = Http.Post(url, json, p.Filial);
                    LogHttp.RegistrarLogEnvio(response, json, LogHttp.IntegracaoMercaFacil.VendaCancelada);
                    // The response is logged against the sale itself as well as in the generic
                    // HTTP log.
                    VendaMercaFacilLog.RegistrarLogEnvio(response, p);
                }
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        private static CouponCancellationMercaFacil GerarCancelamento(VendaMercaFacil p)
        {
            var coupon = new CouponCancellationMercaFacil();
            try
            {
                // The key is branch, coupon and till separated by pipes, then the sale date. For
                // example, branch 3, coupon 1520 and till 2 give "3|1520|2|" followed by the
                // yyyy-MM-dd date.
                coupon.Coupon = $"{p.Filial}|{p.Cupom}|{p.Caixa}|{p.Data.ToString("yyyy-MM-dd")}";
            }
            catch (Exception)
            {
                coupon = null;
                throw;
            }
            return coupon;
        }

        public static List<VendaMercaFacil> VendasCanceladas(long empresa, TipoCupom tipoCupom,
                                                                        DateTime initialDate, DateTime finalDate, string filter)
        {
            try
            {
                var vendas = new List<VendaMercaFacil>();

                // The range is widened to the first day of the start month.
                DateTime initDate = new DateTime(initialDate.Year, initialDate.Month, 1);
                // DaysInMonth gives the last day of the end month, including 29 in a leap-year
                // February.
                DateTime endDate = new DateTime(finalDate.Year, finalDate.Month, DateTime.DaysInMonth(finalDate.Year, finalDate.Month));

                var sql = "select a.cupom, a.data, a.empresa, a.caixa ";
                sql += " from logcancel a ";
                // The inner join keeps only cancelled coupons that already have a row in
                // mercafacil_logs_venda, matched on coupon, date, till and store.
                sql += " inner join mercafacil_logs_venda b on a.cupom = b.cupom and a.data = b.data and a.caixa = b.caixa and a.empresa = b.loja";
                // The query picks sales not yet marked as cancelled, or marked cancelled with an
                // error flag, so those get sent again.
                sql += $" where (b.cancelamento = 0 or (b.cancelamento = 1 and b.possui_erro = 1) )and a.tipo = 6 and a.empresa = {empresa} and a.data between '{initDate.Date.ToString("yyyy-MM-dd")}' and '{endDate.Date.ToString("yyyy-MM-dd")}' ";

                // A non-empty filter is appended as one more AND condition. The one-month overload
                // passes "", which adds nothing.
                if (!string.IsNullOrEmpty(filter))
                    sql += $" and {filter} ";

                // Grouping turns several logcancel rows for the same coupon, till and date into
                // one sale.
                sql += " group by a.cupom, a.caixa, a.data order by a.data, a.caixa, a.cupom";

                using (var conn = LinearMonitorCommons.DB.DBHelper.ConexaoBD())
                using (var reader = LinearMonitorCommons.DB.DBHelper.RecuperaReader(sql, conn))
                {
                    while (reader.Read())
                    {
                        var venda = new VendaMercaFacil();
                        // Till and coupon are read as strings and converted. Convert.ToInt32
                        // throws on non-numeric text, and that exception propagates out of this
                        // method.
                        string Caixa = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "caixa");
                        string Cupom = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "cupom");

                        venda.Caixa = Convert.ToInt32(Caixa);
                        venda.Cupom = Convert.ToInt32(Cupom);
                        venda.Data = reader.GetDateTime(reader.GetOrdinal("data"));
                        venda.Filial = reader.GetInt32(reader.GetOrdinal("empresa"));
                        venda.Cancelamento = true;

                        vendas.Add(venda);
                    }
                }
                return vendas;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
