/*
 * Models a purchase-order line of table cm11a for one product and company, both taken from the
 * Produto given to the constructor. CarregarQuantidadeTotalPendente sums the product's lines on
 * orders with header status 'Parcial' or 'Aberto', and TotalizarQuantidadePendente turns those
 * sums into the quantity still pending. SetarPrecoCompra picks a purchase price by the
 * PC_ULTIMA_COMPRA parameter and keeps it in a private field. Gravar writes that price and the
 * other fields through BaseModel.Salvar.
 */
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.Linq;
using System.Reflection;
using System.Data;
using EvneNex.DB;
using LinearMonitorCommons;
using CydeRo;

namespace MideZo.Model
{
    public class PedidoCompraItem : BaseModel
    {
        /// <summary>
        /// Purchase price that Gravar writes. It stays 0 until a SetarPrecoCompra overload assigns
        /// it.
        /// </summary>
        private decimal _precoCompra = 0;

        // Sum of quantity times package over each loaded line; null until a load finds lines.
        private decimal? _quantidadeTotal = null;

        public decimal Embalagem { get; set; }
        public decimal Quantidade { get; set; }
        public decimal QuantidadeNotaFiscal { get; set; }
        public long CodigoProduto { get; set; }
        public int CodigoEmpresa { get; set; }
        public int Numero { get; set; }
        public decimal PrecoVenda { get; set; }
        public string UnidadeMedida { get; set; }
        public long CodigoFornecedor { get; set; }
        public char TipoUnidadeMedida { get; set; }

        /// <summary>
        /// Only the company and product code come from produto; every other property keeps its
        /// default until it is set or loaded.
        /// </summary>
        public PedidoCompraItem(Produto produto) : base()
        {
            this.NomeTabela = "cm11a";
            this.CodigoEmpresa = produto.Empresa;
            this.CodigoProduto = produto.Codigo;
        }

        /// <summary>
        /// Fills Quantidade, QuantidadeNotaFiscal, Embalagem and _quantidadeTotal with sums over
        /// every cm11a line of this product and company whose cm11 header has cmd_num 'Parcial' or
        /// 'Aberto'. Errors are logged with the method name and rethrown.
        /// </summary>
        public void CarregarQuantidadeTotalPendente()
        {
            try
            {
                string sql = "select SUM(cm11a.cm11_quant) as cm11_quant, SUM(cm11a.cm11_emb) as cm11_emb, SUM(cm11a.cmd_quant) as cmd_quant, SUM(cm11a.cm11_quant * cm11a.cm11_emb) as cm11_total";
                sql += " from cm11";
                sql += " INNER JOIN cm11a on cm11.cm11_num = cm11a.cm11_num AND cm11.cm11_empresa = cm11a.cm11_empresa";
                sql += string.Format(" WHERE cm11.cm11_empresa = {0} AND cm11a.es1_cod = {1} AND (cm11.cmd_num = 'Parcial' OR cm11.cmd_num = 'Aberto')", this.CodigoEmpresa, this.CodigoProduto);

                using (IDbConnection cnn = LinearMonitorCommons.DB.DBHelper.ConexaoBD())
                {
                    using (IDataReader reader = EvneNex.DB.DBHelper.RecuperaReader(sql, cnn, -1, CommandBehavior.Default))
                    {
                        // The aggregate query yields a single row. With no matching lines each SUM
                        // is NULL, so each property keeps its earlier value and _quantidadeTotal
                        // stays null.
                        if (reader.Read())
                        {
                            if (!reader.IsDBNull(reader.GetOrdinal("cm11_quant")))
                            {
                                this.Quantidade = reader.GetDecimal(reader.GetOrdinal("cm11_quant"));
                            }
                            if (!reader.IsDBNull(reader.GetOrdinal("cmd_quant")))
                            {
                                this.QuantidadeNotaFiscal = reader.GetDecimal(reader.GetOrdinal("cmd_quant"));
                            }
                            if (!reader.IsDBNull(reader.GetOrdinal("cm11_emb")))
                            {
                                this.Embalagem = reader.GetDecimal(reader.GetOrdinal("cm11_emb"));
                            }
                            if (!reader.IsDBNull(reader.GetOrdinal("cm11_total")))
                            {
                                this._quantidadeTotal = reader.GetDecimal(reader.GetOrdinal("cm11_total"));
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Uses the loaded total rather than Quantidade times Embalagem, because after a load those
        /// hold separate sums. For the lines below, (2+3) x (12+6) gives 90, not 42. Without a
        /// loaded total, the values set by the caller are multiplied instead.
        /// </summary>
        public decimal TotalizarQuantidadePendente()
        {
            // Works on the sum of per-line products. Lines of 2 x 12 and 3 x 6 with
            // QuantidadeNotaFiscal 30 give 24 + 18 - 30 = 12.
            return (this._quantidadeTotal ?? (this.Quantidade * this.Embalagem)) - this.QuantidadeNotaFiscal;
        }

        /// <summary>
        /// For TipoUnidadeMedida 'v' the price is per sale package; for any other value it is per
        /// purchase package. The Produto lookup runs before the switch, even when the parameter
        /// leads to no price.
        /// </summary>
        public void SetarPrecoCompra()
        {
            int ultimaCompra = Helper.RecuperarParametro<int>("PC_ULTIMA_COMPRA");
            decimal preco = 0;

            Produto produto = Produto.LocalizarPorCodigo(this.CodigoProduto, this.CodigoEmpresa);

            switch (ultimaCompra)
            {
                // Parameter values outside 0 to 5 leave the stored price untouched.
                default: return;

                case 0:
                case 5:
                    // Cases 0 and 5 scale the product's own PrecoCompra by the package size. For
                    // example, PrecoCompra 2 with sale package 6 gives 12 for 'v'.
                    preco = this.TipoUnidadeMedida == 'v' ? produto.PrecoCompra * produto.QuantidadeEmbalagemVenda : produto.PrecoCompra * produto.QuantidadeEmbalagemCompra;
                    this.SetarPrecoCompra(preco);

                    break;

                case 1:
                case 3:
                    // Cases 1 and 3 take the last order-line price and rescale it for 'v': 120
                    // over purchase package 12 is 10 per unit, and times sale package 6 gives 60.
                    // UltimoPrecoCompra rereads the parameter, so only case 1 limits the search to
                    // this company.
                    preco = this.TipoUnidadeMedida == 'v' ? (UltimoPrecoCompra(this.CodigoProduto, this.CodigoEmpresa) / produto.QuantidadeEmbalagemCompra) * produto.QuantidadeEmbalagemVenda : UltimoPrecoCompra(this.CodigoProduto, this.CodigoEmpresa);
                    this.SetarPrecoCompra(preco);
                    break;

                case 2:
                case 4:
                    // Cases 2 and 4 apply the same rescaling to the price returned by
                    // NotaFiscalEntradaItem.UltimoPrecoCompra.
                    preco = this.TipoUnidadeMedida == 'v' ? (NotaFiscalEntradaItem.UltimoPrecoCompra(this.CodigoProduto, this.CodigoEmpresa) / produto.QuantidadeEmbalagemCompra) * produto.QuantidadeEmbalagemVenda : NotaFiscalEntradaItem.UltimoPrecoCompra(this.CodigoProduto, this.CodigoEmpresa);
                    this.SetarPrecoCompra(preco);
                    break;
            }
        }

        public void SetarPrecoCompra(decimal precoCompra)
        {
            this._precoCompra = precoCompra;
        }

        /// <summary>
        /// Clears and rebuilds the field list so that nothing from an earlier call is kept. It then
        /// saves this line under the given order number and item number.
        /// </summary>
        public void Gravar(long codigoPedido, int numeroItem)
        {
            this.campos.Clear();
            this.campos.Add(new Campo("cm11_num", codigoPedido, "Integer"));
            this.campos.Add(new Campo("cm11_item", numeroItem, "Integer"));
            this.campos.Add(new Campo("cm11_empresa", this.CodigoEmpresa, "Integer"));
            this.campos.Add(new Campo("es1_cod", this.CodigoProduto, "Integer"));
            this.campos.Add(new Campo("cm11_quant", this.Quantidade, "Decimal"));
            // Holds whatever SetarPrecoCompra stored, or 0 if it was never called.
            this.campos.Add(new Campo("cm11_prcompra", this.ObterPrecoCompra(), "Decimal"));
            this.campos.Add(new Campo("cm11_prvarejo", this.PrecoVenda, "Decimal"));
            this.campos.Add(new Campo("cm11_um", this.TipoUnidadeMedida));
            this.campos.Add(new Campo("cm11_emb", this.Embalagem, "Decimal"));
            this.campos.Add(new Campo("cg2_cod", this.CodigoFornecedor, "Integer"));
            this.campos.Add(new Campo("cm11_umcompra", this.UnidadeMedida));

            base.Salvar(this);
        }

        /// <summary>
        /// Returns the cm11_prcompra of the product's line with the highest cm11_num, or 0 when no
        /// line exists. Errors are logged and rethrown.
        /// </summary>
        public static decimal UltimoPrecoCompra(long codigoProduto, long codigoEmpresa)
        {
            try
            {
                int ultimaCompra = Helper.RecuperarParametro<int>("PC_ULTIMA_COMPRA");

                string sql = string.Format("select cm11_prcompra " +
                                " from cm11a " +
                                " where es1_cod = {0}", codigoProduto);

                // Only parameter value 1 restricts the search to the given company. With any other
                // value, 3 included, lines of every company count.
                if (ultimaCompra == 1)
                {
                    sql += string.Format(" and cm11_empresa = {0}", codigoEmpresa);
                }

                sql += " order by cm11_num desc limit 1";

                using (IDbConnection cnn = LinearMonitorCommons.DB.DBHelper.ConexaoBD())
                {
                    using (IDataReader reader = EvneNex.DB.DBHelper.RecuperaReader(sql, cnn, -1, CommandBehavior.Default))
                    {
                        return reader.Read() ? reader.GetDecimal(reader.GetOrdinal("cm11_prcompra")) : 0;
                    }
                }
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        public decimal ObterPrecoCompra()
        {
            return this._precoCompra;
        }
    }
}
