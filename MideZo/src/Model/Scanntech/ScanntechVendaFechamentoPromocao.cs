/*
 * Gathers the products sold under Scanntech promotions on one log's date and posts each group to
 * the Scanntech promotion-closing endpoint. PendentesPorLog joins the sales table named by the log
 * with transmitted log rows whose promotion closing is still pending, and with products, promotion
 * sales and promotions. It returns one object per register, date, product, barcode, cancellation
 * flag and Scanntech promotion id. The caller then calls Transmitir on each object, which posts
 * its JSON and turns HTTP failures into exceptions that carry the server's reply and the JSON that
 * was sent.
 */
using MideZo;
using MideZo.Modules.Tarefas;
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Net;
using System.Reflection;
using System.Runtime.Serialization;
using static LinearMonitorCommons.Helper;

namespace MideZo.Model.Scanntech
{
    [DataContract]
    public class ScanntechVendaFechamentoPromocao
    {
        public String Caixa { get; set; }

        [DataMember(Name = "importe")]
        public decimal TotalVenda { get; set; }

        [DataMember(Name = "descuento")]
        public decimal TotalDesconto { get; set; }

        [DataMember(Name = "codigoArticulo")]
        public long CodigoProduto { get; set; }

        [DataMember(Name = "codigoBarras")]
        public string CodigoBarras { get; set; }

        [DataMember(Name = "codigoPromocion")]
        public long IdPromocaoScanntech { get; set; }

        [DataMember(Name = "cantidad")]
        public decimal Quantidade { get; set; }

        [DataMember(Name = "cancelacion")]
        public bool Cancelamento { get; set; }

        [DataMember(Name = "fechaVentas")]
        public string DataFechamento { get; set; }

        public long ScanntechLogVendaId { get; set; }

        public long CodigoLocalScanntech { get; set; }

        /// <summary>
        /// Retorna uma lista com os produtos separados por promocao
        /// </summary>
        public static List<ScanntechVendaFechamentoPromocao> PendentesPorLog(ScanntechVendaLog scanntechVendaLog)
        {
            List<ScanntechVendaFechamentoPromocao> retorno = new List<ScanntechVendaFechamentoPromocao>();
            long codigoLocalScanntech = 0L;

            try
            {
                //select que vai verificar as promocoes de todos os produtos vendidos
                string sql = "SELECT l.caixa, l.data,codprod AS es1_cod, codbusca AS codigo_barra, SUM(pv.quant) AS quant_vendida, ";
                // Quantity comes from promocao_venda and unit price from the sales line, so the
                // totals cover only the promoted quantity.
                sql += "SUM(pv.quant * l.prunit) AS total_vendido, SUM(l.desconto) AS total_desconto, SUM(acrescimo) AS total_acrescimo, ";
                sql += "p.id_promocao_scanntech,s.cancelamento ";
                sql += $"FROM {scanntechVendaLog.TabelaVenda} l ";
                sql += $"INNER JOIN scanntech_venda_logs s ON s.cupom = l.cupom AND s.data = l.data AND s.caixa = l.caixa AND s.loja = '{scanntechVendaLog.EmpresaCodigo.ToString("000")}' ";
                sql += $"INNER JOIN es1 ON es1.es1_cod = l.codprod AND es1.es1_empresa = {scanntechVendaLog.EmpresaCodigo} ";
                sql += $"inner join promocao_venda pv on pv.cupom = l.cupom and  pv.data = l.data and pv.caixa = l.caixa and pv.item = l.item and pv.es1_cod =l.codprod and pv.empresa = {scanntechVendaLog.EmpresaCodigo} ";
                sql += $"inner join promocao p on p.codigo = pv.codigo ";
                // Only rows with a product code, a sale already sent, a promotion closing not yet
                // sent and a Scanntech promotion id are kept, all on the log's date.
                sql += $"WHERE l.codprod > 0 and s.fechamento_promocao_transmitido = 0 and s.venda_transmitida = 1 and p.id_promocao_scanntech > 0 AND l.data = '{FormataData(scanntechVendaLog.Data)}' ";
                //não retirar espaço para montar o sql corretamente
                sql += "GROUP BY l.caixa,l.data,es1_cod, codigo_barra, s.cancelamento,p.id_promocao_scanntech";

                using var conexao = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel);
                using var dr = DBHelper.RecuperaReader(sql, conexao);

                // Looked up once and copied into every result.
                codigoLocalScanntech = Empresa.RetornaCodigoLocalScanntech(scanntechVendaLog.EmpresaCodigo);

                while (dr.Read())
                {
                    // TotalVenda is sold value minus the rounded discount plus the surcharge, then
                    // rounded again. For example, 30.00 sold with a 5.00 discount and a 1.00
                    // surcharge gives 26.00. Cancelamento reads a 0/1 smallint.
                    var fechamentoPromocao = new ScanntechVendaFechamentoPromocao
                    {
                        TotalDesconto = Util.FormataValorDecimal(dr.GetDecimal(dr.GetOrdinal("total_desconto")), 3),
                        TotalVenda = Util.FormataValorDecimal(dr.GetDecimal(dr.GetOrdinal("total_vendido")) - Util.FormataValorDecimal(dr.GetDecimal(dr.GetOrdinal("total_desconto")), 3) + dr.GetDecimal(dr.GetOrdinal("total_acrescimo")), 3),
                        CodigoProduto = Convert.ToInt64(dr.GetValue(dr.GetOrdinal("es1_cod"))),
                        CodigoBarras = dr.GetString(dr.GetOrdinal("codigo_barra")),
                        Quantidade = Util.FormataValorDecimal(dr.GetDecimal(dr.GetOrdinal("quant_vendida")), 2),
                        Cancelamento = Convert.ToBoolean(dr.GetInt16(dr.GetOrdinal("cancelamento"))),
                        DataFechamento = dr.GetDateTime(dr.GetOrdinal("data")).ToString("yyyy-MM-dd"),
                        Caixa = dr.GetString(dr.GetOrdinal("caixa")),
                        IdPromocaoScanntech = Convert.ToInt64(dr.GetValue(dr.GetOrdinal("id_promocao_scanntech"))),
                        CodigoLocalScanntech = codigoLocalScanntech

                    };
                    retorno.Add(fechamentoPromocao);
                }
            }
            catch (Exception e)
            {
                // The error is logged together with this method's identity, then rethrown with its
                // stack trace kept.
                EvneNex.DB.DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod());
                throw;
            }
            return retorno;
        }

        /// <summary>
        /// Posts this promotion closing. Any failure is rethrown so the caller can decide what to
        /// do with this record.
        /// </summary>
        public void Transmitir(ScanntechConfig scanntechConfig)
        {
            string json = "";
            try
            {
                string url = ApiURL.ScanntechUrlVendaFechamentoPromocao(scanntechConfig.CodigoEmpresa, CodigoLocalScanntech, Caixa);

                json = BaseModel.ToJson(this);

                HttpRequest.Request(
                    url,
                    json,
                    HttpRequest.ScanntechHeaders(scanntechConfig),
                    "POST"
                );
            }
            catch (WebException wex)
            {
                // With no response, the exception message and the sent JSON are wrapped, and the
                // original exception is kept as the inner one.
                if (wex.Response == null)
                    throw new Exception(wex.Message + $"\n JSON: {json}", wex);
                // The response is disposed once its body has been read. The thrown exception has
                // the body and the JSON as its message, without the WebException attached.
                using (WebResponse response = wex.Response)
                {
                    using (Stream data = response.GetResponseStream())
                    {
                        using (var reader = new StreamReader(data))
                        {
                            throw new Exception(reader.ReadToEnd() + $"\n JSON: {json}");
                        }
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
