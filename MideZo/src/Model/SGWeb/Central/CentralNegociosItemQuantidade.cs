/*
 * Writes one quantity row to centralnegocios_quant for a given central, client, product and
 * payment-condition entry. Gravar first calls RegistroJaExiste, which looks for a row with the
 * same cen_codigo, cg1_cod, es1_cod and item_fn4. If such a row is found, Gravar updates its
 * quantities and values; otherwise it inserts a full row. Decimal values pass through
 * Util.FormataDecimalMysql before being placed in the SQL text, and each query opens its own
 * connection.
 */
using System;
using System.Data;
using System.Linq;
using EvneNex.DB;
using LinearMonitorCommons.Model;
using RenveLio;

namespace MideZo.Model.SGWeb.Central
{
    public class CentralNegociosItemQuantidade
    {
        public int CentralCodigo { get; set; }
        public int ClienteCodigo { get; set; }
        public int ProdutoCodigoInterno { get; set; }
        public decimal? QuantidadeTemporaria { get; set; }
        public decimal? QuantidadeFinal { get; set; }
        public int CondicaoPagamentoCodigo { get; set; }
        public byte TipoRetirada { get; set; }
        public decimal ValorFrete { get; set; }
        public decimal ValorProduto { get; set; }
        public decimal? ValorTotalFinal { get; set; }
        public decimal? ValorTotalTemporario { get; set; }
        public byte Status { get; set; }
        public decimal QuantidadePedidoVenda { get; set; }
        public int CentralNegociosCondicaoPagamentoId { get; set; }

        public bool Gravar()
        {
            try
            {
                string sql = "";

                if (RegistroJaExiste())
                {
                    // An update touches only the two quantity columns, the unit value and the two
                    // total columns; retirada, frete, status, fn4_cod and pv2_quant keep what the
                    // insert stored.
                    sql = "update centralnegocios_quant set";
                    // cen_quant2 and cen_quant both receive QuantidadeFinal, and the two total
                    // columns below likewise both receive ValorTotalFinal.
                    sql += string.Format(" cen_quant2 = {0},", Util.FormataDecimalMysql(this.QuantidadeFinal));
                    sql += string.Format(" cen_quant = {0},", Util.FormataDecimalMysql(this.QuantidadeFinal));
                    sql += string.Format(" cen_valor = {0},", Util.FormataDecimalMysql(this.ValorProduto));
                    sql += string.Format(" cen_valortotal = {0},", Util.FormataDecimalMysql(this.ValorTotalFinal));
                    sql += string.Format(" cen_valortotal2 = {0}", Util.FormataDecimalMysql(this.ValorTotalFinal));
                    // This key must stay identical to the one in RegistroJaExiste, or the
                    // existence check and the update would address different rows.
                    sql += string.Format(" where cen_codigo = {0} and cg1_cod = {1} and es1_cod = {2} and item_fn4 = {3}", this.CentralCodigo, this.ClienteCodigo, this.ProdutoCodigoInterno, this.CentralNegociosCondicaoPagamentoId);
                }
                else
                {
                    // The 14 columns listed here match the 14 values appended below, in the same
                    // order; fn4_cod takes CondicaoPagamentoCodigo while item_fn4 takes
                    // CentralNegociosCondicaoPagamentoId.
                    sql = "insert into centralnegocios_quant (cen_codigo, cg1_cod, es1_cod, cen_quant2, cen_quant, cen_retirada, cen_frete, cen_valor, cen_valortotal2, cen_valortotal, cen_status, fn4_cod, pv2_quant, item_fn4) values";
                    sql += "(";
                    sql += string.Format("{0},{1},{2},", this.CentralCodigo, this.ClienteCodigo, this.ProdutoCodigoInterno);
                    sql += string.Format("{0},{1},", Util.FormataDecimalMysql(this.QuantidadeFinal), Util.FormataDecimalMysql(this.QuantidadeFinal));
                    sql += string.Format("{0},{1},{2},", this.TipoRetirada, Util.FormataDecimalMysql(this.ValorFrete), Util.FormataDecimalMysql(this.ValorProduto));
                    sql += string.Format("{0},{1},{2},", Util.FormataDecimalMysql(this.ValorTotalFinal), Util.FormataDecimalMysql(this.ValorTotalFinal), this.Status);
                    sql += string.Format("{0},{1},{2}", this.CondicaoPagamentoCodigo, Util.FormataDecimalMysql(this.QuantidadePedidoVenda), this.CentralNegociosCondicaoPagamentoId);
                    sql += ")";
                }

                using (IDbConnection cx = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    DBHelper.ExecutaInstrucaoSQL(sql, cx, false);
                }
            }
            catch (Exception e)
            {
                DBHelper.TrataErroLog(e, System.Reflection.MethodBase.GetCurrentMethod(), null);
                // The error is logged and then rethrown, so a failed write never returns false;
                // every path that returns gives true.
                throw;
            }

            return true;
        }

        /// <summary>
        /// Verifica se já existe lançamento na centralnegocios_quant
        /// </summary>
        private bool RegistroJaExiste()
        {
            try
            {
                string sql = "select cen_codigo";
                sql += " from centralnegocios_quant";
                sql += string.Format(" where cen_codigo = {0} and cg1_cod = {1} and es1_cod = {2} and item_fn4 = {3}", this.CentralCodigo, this.ClienteCodigo, this.ProdutoCodigoInterno, this.CentralNegociosCondicaoPagamentoId);

                using (IDbConnection cx = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader dr = DBHelper.RecuperaReader(sql, cx, -1, CommandBehavior.Default))
                    {
                        // True when at least one row matches the key; the nested using blocks
                        // dispose the reader before the connection.
                        return dr.Read();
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
