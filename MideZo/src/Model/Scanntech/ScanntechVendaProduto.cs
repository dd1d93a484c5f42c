/*
 * Builds the item list of one point-of-sale sale (cupom, date, register) in the JSON shape sent to
 * Scanntech, with member names taken from the DataMember attributes. PorVenda joins the sale log
 * table named by ScanntechVendaLog with product, retail-price and promotion tables. For each line
 * it works out the unit price, discount and total, and it attaches a promotion classification when
 * a Scanntech promotion applies. Regular sales read log rows of tipo '1'; cancelled sales read
 * tipo '2'.
 */
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Runtime.Serialization;
using System.Text;

namespace MideZo.Model.Scanntech
{
    [DataContract]
    public class ScanntechVendaProduto
    {
        [DataMember(Name = "codigoArticulo")]
        public long CodigoProduto { get; set; }
        [DataMember(Name = "codigoBarras")]
        public string CodigoBarra { get; set; }
        [DataMember(Name = "descripcionArticulo")]
        public string Descricao { get; set; }
        [DataMember(Name = "cantidad")]
        public decimal Quantidade { get; set; }
        [DataMember(Name = "importeUnitario")]
        public decimal PrecoUnitario { get; set; }
        [DataMember(Name = "importe")]
        public decimal ValorTotal { get; set; }
        [DataMember(Name = "descuento")]
        public decimal Desconto { get; set; }
        /// <summary>
        /// Has no DataMember, so DataContract serialization leaves it out; PorVenda does not set
        /// it.
        /// </summary>
        public decimal DescontoExtra { get; set; }
        [DataMember(Name = "recargo")]
        public decimal Acrescimo { get; set; }
        /// <summary>
        /// Not serialized; PorVenda moves any surcharge here from Acrescimo.
        /// </summary>
        public decimal AcrescimoTotal { get; set; }
        /// <summary>
        /// EmitDefaultValue = false omits this from the JSON while it is null, which holds unless a
        /// promotion discount was attached.
        /// </summary>
        [DataMember(Name = "clasificacionDescuento", EmitDefaultValue = false)]
        public ScanntechVendaProdutoClassificacaoDesconto ClassificacaoDesconto { get; set; }

        /// <summary>
        /// Returns the sale's items in log item order. The list is empty when log.TabelaVenda does
        /// not exist or no row matches. Errors are logged and rethrown.
        /// </summary>
        public static List<ScanntechVendaProduto> PorVenda(ScanntechVendaLog log, string cupom, DateTime data, string caixa, bool vendaCancelada, long id_scann,
            IDbConnection _conexao)
        {
            List<ScanntechVendaProduto> produtos = new List<ScanntechVendaProduto>();

            if(!DBHelper.TabelaExistente(log.TabelaVenda))
            {
                return produtos;
            }

            string whereTipoVenda = " and log.tipo = '1' ";
            if (vendaCancelada)
            {
                whereTipoVenda = " and log.tipo = '2' ";
            }

            try
            {
                StringBuilder sb = new StringBuilder();

                #region Produtos venda

                // The barcode is the promotion item's barcode when there is one, otherwise the
                // code entered at the register. A 14-digit code starting with 1-9 is replaced by
                // the product code. One starting with 0 is cast to unsigned, which drops leading
                // zeros: 07891234567895 becomes 7891234567895. Codes of any other length pass
                // through unchanged. Grouping by product and item collapses duplicate
                // promotion-join rows into one row per sold item.
                sb.AppendLine("select log.codprod as es1_cod, " +
                    "(case " +
                    "when length(coalesce(pp.es1_codbarra, log.codbusca)) = 14 and left(coalesce(pp.es1_codbarra, log.codbusca), 1) in ('1','2','3','4','5','6','7','8','9') then log.codprod " +
                    "when length(coalesce(pp.es1_codbarra, log.codbusca)) = 14 and left(coalesce(pp.es1_codbarra, log.codbusca), 1) in ('0') then cast(coalesce(pp.es1_codbarra, log.codbusca) as unsigned) " +
                    "else coalesce(pp.es1_codbarra, log.codbusca) " +
                    "end) as codigo_barra, " +
                    "es1p.es1_desc, log.quant, log.prunit, log.total,log.desconto, log.acrescimo, log.promo, es1.es1_prvarejo as preco_unitario," +
                    "log.tipo,log.tipo_promo, log.promo_retroativo,pv.quant as qtde_promocao, pv.tipo as pv_tipo " +
                    "from " + log.TabelaVenda + " log " +
                    "left join es1p on es1p.es1_cod = log.codprod " +
                    "left join es1 on es1.es1_cod = log.codprod and es1.es1_empresa = " + log.EmpresaCodigo + " " +
                    "left join promocao_venda pv on pv.empresa = " + log.EmpresaCodigo + " and pv.cupom = log.cupom and pv.data = log.data and pv.caixa = log.caixa and pv.item = log.item and pv.es1_cod = log.codprod " +
                    "left join promocao_itens pp on pp.codigo = pv.codigo and pp.empresa = pv.empresa and pp.es1_cod = pv.es1_cod " +
                    "where log.caixa = '" + EscapaSql(caixa) + "' and log.cupom = '" + EscapaSql(cupom) + "' and log.data = '" + Helper.FormataData(data, 0) + "' " + whereTipoVenda + 
                    "group by log.codprod, log.item " +
                    "order by log.item");
                #endregion

                using (IDataReader reader = DBHelper.RecuperaReader(sb.ToString(), _conexao, -1, CommandBehavior.Default))
                {
                    while (reader.Read())
                    {

                        #region Produtos Venda
                        ScanntechVendaProduto p = new ScanntechVendaProduto();

                        // A line with product code 0, or with no catalogue description or retail
                        // price, is sent as product 999999 with a fixed description and the price
                        // actually charged.
                        if ((Convert.ToInt64(reader.GetValue(reader.GetOrdinal("es1_cod"))) == 0) || (reader.IsDBNull(reader.GetOrdinal("es1_desc")) ||
                            reader.IsDBNull(reader.GetOrdinal("preco_unitario"))))
                        {
                            p.CodigoProduto = 999999;
                            p.Descricao = "Produto nao definido";
                            p.PrecoUnitario = global::MideZo.Util.FormataValorDecimal(reader.GetDecimal(reader.GetOrdinal("prunit")));
                        }
                        else
                        {
                            p.CodigoProduto = Convert.ToInt64(reader.GetValue(reader.GetOrdinal("es1_cod")));
                            p.Descricao = reader.GetString(reader.GetOrdinal("es1_desc")).Trim();
                            p.PrecoUnitario = global::MideZo.Util.FormataValorDecimal(reader.GetDecimal(reader.GetOrdinal("preco_unitario")));
                        }

                        p.CodigoBarra = reader.GetString(reader.GetOrdinal("codigo_barra"));

                        p.Quantidade = global::MideZo.Util.FormataValorDecimal(reader.GetDecimal(reader.GetOrdinal("quant")));
                        // The price charged at the register. When the product was found,
                        // PrecoUnitario still holds the catalogue retail price at this point.
                        decimal precoUnitarioProdVenda = reader.GetDecimal(reader.GetOrdinal("prunit"));

                        p.Acrescimo = global::MideZo.Util.FormataValorDecimal(reader.GetDecimal(reader.GetOrdinal("acrescimo")));

                        long codigoPromocao = 0;
                        // Only promotion type 5 is looked up, and its retroactive promoter number
                        // is translated to a Scanntech promotion code. Any other type leaves the
                        // code at 0, so the line takes the non-promotional branch.
                        if (Convert.ToInt32(reader.GetValue(reader.GetOrdinal("tipo_promo"))) == 5)
                        {
                            long promotor = Convert.ToInt64(reader.GetValue(reader.GetOrdinal("promo_retroativo")));
                            codigoPromocao = Promocao.RecuperaCodigoScanntech(log.EmpresaCodigo, promotor);
                        }

                        if (codigoPromocao > 0)
                        {
                            decimal desconto = 0;
                            decimal vlrTotalItemNaoPromocional = 0;
                            // When the register price differs from the catalogue price and no
                            // discount was recorded, the discount is the price difference times
                            // the quantity, and the total stays as logged. Example: quantity 2,
                            // catalogue 10.00 and charged 8.00 give a discount of 4.00 at a unit
                            // price of 10.00. A higher charged price makes the difference
                            // negative, so the charged price is kept and the discount is 0.
                            if (precoUnitarioProdVenda != p.PrecoUnitario && (reader.GetDecimal(reader.GetOrdinal("desconto")) == 0))
                            {
                                vlrTotalItemNaoPromocional = reader.GetDecimal(reader.GetOrdinal("total"));
                                desconto = p.Quantidade * (p.PrecoUnitario - precoUnitarioProdVenda);

                                if (desconto < 0)
                                {
                                    p.PrecoUnitario = precoUnitarioProdVenda;
                                    desconto = 0;
                                }
                            }
                            else
                            {
                                // Otherwise the recorded discount is used, the total is the logged
                                // total minus that discount, and the unit price becomes the
                                // charged price.
                                vlrTotalItemNaoPromocional = (reader.GetDecimal(reader.GetOrdinal("total")) - reader.GetDecimal(reader.GetOrdinal("desconto")));
                                desconto = reader.GetDecimal(reader.GetOrdinal("desconto"));
                                p.PrecoUnitario = precoUnitarioProdVenda;
                            }                            
                        
                            p.Desconto = MideZo.Util.FormataValorDecimal(desconto);
                            p.ValorTotal = global::MideZo.Util.FormataValorDecimal(vlrTotalItemNaoPromocional);

                            if(desconto > 0)
                            {
                                // The classification is attached only when ScanntechConfig(0)
                                // reports API version v2.0 or an empty version. The promotion
                                // quantity is set only when the promotion row supplies one.
                                ScanntechConfig config = new ScanntechConfig(0);

                                if (config.VersaoApi.Equals("v2.0") || config.VersaoApi.Equals(""))
                                {
                                    p.ClassificacaoDesconto = new ScanntechVendaProdutoClassificacaoDesconto();
                                    p.ClassificacaoDesconto.CodigoPromocaoScanntech = codigoPromocao;
                                    if (!reader.IsDBNull(reader.GetOrdinal("qtde_promocao")))
                                    {
                                        p.ClassificacaoDesconto.Quantidade = global::MideZo.Util.FormataValorDecimal(reader.GetDecimal(reader.GetOrdinal("qtde_promocao")));
                                    }
                                    p.ClassificacaoDesconto.Desconto = Util.FormataValorDecimal(desconto);
                                }
                            }
                        }
                        else
                        {
                            // Without a promotion, the line carries the register price, the
                            // recorded discount, and the logged total minus that discount.
                            p.PrecoUnitario = precoUnitarioProdVenda;

                            decimal vlrTotalItemSemDesconto = reader.GetDecimal(reader.GetOrdinal("total")) - reader.GetDecimal(reader.GetOrdinal("desconto"));
                            p.Desconto = global::MideZo.Util.FormataValorDecimal(reader.GetDecimal(reader.GetOrdinal("desconto")));
                            p.ValorTotal = global::MideZo.Util.FormataValorDecimal(vlrTotalItemSemDesconto);
                        }

                        
                        // A surcharge is subtracted from the total and moved to AcrescimoTotal, so
                        // recargo is 0 in the JSON. Example: a total of 12.00 with a 2.00
                        // surcharge becomes a total of 10.00 with AcrescimoTotal 2.00.
                        if (p.Acrescimo > 0)
                        {
                            p.ValorTotal = p.ValorTotal - p.Acrescimo;
                            p.AcrescimoTotal = p.Acrescimo;
                            p.Acrescimo = 0;
                        }

                        // Keeps tipo '1' rows, and keeps tipo '2' rows only for a cancelled sale,
                        // which matches the tipo filter already in the query.
                        if ((reader.GetString(reader.GetOrdinal("tipo")) == "2" & vendaCancelada) ||
                             (reader.GetString(reader.GetOrdinal("tipo")) == "1"))
                        {
                            produtos.Add(p);
                        }
                        #endregion
                    }
                }
            }
            catch (Exception e)
            {
                global::EvneNex.DB.DBHelper.TrataErroLog(e, System.Reflection.MethodBase.GetCurrentMethod());
                throw;
            }

            return produtos;
        }

        /// <summary>
        /// Doubles backslashes and single quotes so caixa and cupom fit inside the quoted SQL
        /// literals; null becomes empty.
        /// </summary>
        private static string EscapaSql(string valor)
        {
            return (valor ?? "").Replace("\\", "\\\\").Replace("'", "''");
        }
    }

    /// <summary>
    /// Promotion details for one item, serialized as clasificacionDescuento: the Scanntech
    /// promotion id, the promotion quantity and the discount.
    /// </summary>
    [DataContract()]
    public class ScanntechVendaProdutoClassificacaoDesconto
    {
        [DataMember(Name = "idPromocion")]
        public long CodigoPromocaoScanntech { get; set; }
        [DataMember(Name = "cantidad")]
        public decimal Quantidade { get; set; }
        [DataMember(Name = "descuento")]
        public decimal Desconto { get; set; }
    }
}
