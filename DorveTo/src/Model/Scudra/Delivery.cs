using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using EvneNex;
using EvneNex.Model;

namespace DorveTo.Model.Scudra
{
    /// <summary>
    /// One delivery of a Scudra purchase order: the ERP purchase order (cm11, items in cm11a) of
    /// the receiving company. OrderId is the order number (cm11_num) and RecipientId the company
    /// (cm11_empresa).
    /// </summary>
    [DataContract]
    public class Delivery : BaseModel
    {
        [DataMember(Name = "order_id", IsRequired = false)]
        public System.Int64 OrderId { get; set; }

        [DataMember(Name = "recipient_id", IsRequired = true)]
        public System.Int32 RecipientId { get; set; }

        [DataMember(Name = "delivery_date", IsRequired = false)]
        public System.String DeliveryDate { get; set; }

        [DataMember(Name = "items", IsRequired = true)]
        public IList<Item> Items { get; set; }

        public Delivery() : base()
        {
            IdAutoIncrement = false;
            NomeCampoId = "cm11_num";
            NomeTabela = "cm11";
            Items = new List<Item>();
        }

        public bool Gravar(string dataFaturamento, int comprador, int formaPagamento, long fornecedor, List<ItemUnitPriceMap> precos, PedidoCompraScudra.TipoPedido tipoPedido, decimal custoFrete, string tipoFrete, Subsidy subsidio)
        {
            return Gravar(dataFaturamento, comprador, formaPagamento, fornecedor, precos, tipoPedido, null, custoFrete, tipoFrete, subsidio);
        }

        /// <summary>
        /// Writes the order header and one item per SKU, priced from the order's price map. With
        /// an origin order (rateado/unificado), each item is also recorded as a transfer from it
        /// (cm11b). A subsidy is written against the new order.
        /// </summary>
        public bool Gravar(string dataFaturamento, int comprador, int formaPagamento, long fornecedor, List<ItemUnitPriceMap> precos, PedidoCompraScudra.TipoPedido tipoPedido, Delivery pedidoOrigem, decimal custoFrete, string tipoFrete, Subsidy subsidio)
        {
            if (OrderId == 0)
                OrderId = Util.ProxCod("cm11 where cm11_empresa = " + RecipientId, "cm11_num");

            decimal total = 0;
            foreach (var item in Items)
                total += Math.Round(item.Quant * PrecoUnitario(precos, item.Sku), 2);

            string nomeTabela = NomeTabela;
            try
            {
                campos.Clear();
                campos.Add(new Campo("cm11_num", OrderId, TipoCampo.Integer));
                campos.Add(new Campo("cm11_empresa", RecipientId, TipoCampo.Integer));
                campos.Add(new Campo("cg2_cod", fornecedor, TipoCampo.Integer));
                campos.Add(new Campo("cg9_cod", comprador, TipoCampo.Integer));
                campos.Add(new Campo("fn4_cod", formaPagamento, TipoCampo.Integer));
                campos.Add(new Campo("cm11_data", DateTime.Now.ToString("yyyy-MM-dd"), TipoDadoCampo.Data));
                campos.Add(new Campo("cm11_dtfat", Convert.ToDateTime(dataFaturamento.Substring(0, Math.Min(10, dataFaturamento.Length))).ToString("yyyy-MM-dd"), TipoDadoCampo.Data));
                if (!string.IsNullOrEmpty(DeliveryDate))
                    campos.Add(new Campo("cm11_dtentrega", Convert.ToDateTime(DeliveryDate.Substring(0, Math.Min(10, DeliveryDate.Length))).ToString("yyyy-MM-dd"), TipoDadoCampo.Data));
                campos.Add(new Campo("cm11_total", total, TipoCampo.Decimal));
                campos.Add(new Campo("cm11_frete", custoFrete, TipoCampo.Decimal));
                campos.Add(new Campo("cm11_tipofrete", tipoFrete ?? "", TipoCampo.String));
                campos.Add(new Campo("cm11_obs", "Pedido Scudra (" + tipoPedido.ToString() + ")", TipoCampo.String));
                Salvar(this, string.Format("cm11_num = {0} and cm11_empresa = {1}", OrderId, RecipientId), true, true);

                NomeTabela = "cm11a";
                int sequencia = 0;
                foreach (var item in Items)
                {
                    campos.Clear();
                    campos.Add(new Campo("cm11_num", OrderId, TipoCampo.Integer));
                    campos.Add(new Campo("cm11_empresa", RecipientId, TipoCampo.Integer));
                    campos.Add(new Campo("cm11_item", ++sequencia, TipoCampo.Integer));
                    campos.Add(new Campo("es1_cod", item.Sku, TipoCampo.Integer));
                    campos.Add(new Campo("cm11_quant", item.Quant, TipoCampo.Decimal));
                    campos.Add(new Campo("cm11_prcompra", PrecoUnitario(precos, item.Sku), TipoCampo.Decimal));
                    campos.Add(new Campo("cg2_cod", fornecedor, TipoCampo.Integer));
                    Salvar(this, "", true, true);
                }
            }
            finally
            {
                NomeTabela = nomeTabela;
            }

            if (pedidoOrigem != null)
            {
                foreach (var item in Items)
                    new Transfer().Gravar(item, pedidoOrigem, this);
            }

            if (subsidio != null)
                subsidio.Gravar(OrderId, RecipientId);

            return true;
        }

        private static decimal PrecoUnitario(List<ItemUnitPriceMap> precos, long sku)
        {
            var preco = precos?.FirstOrDefault(p => p.Sku == sku);
            return preco == null ? 0 : preco.UnitPrice;
        }

        /// <summary>Removes the order (header, items, transfers and subsidy) of the given company.</summary>
        public static void Excluir(long codigoPedido, int codigoEmpresa)
        {
            string condicao = string.Format(" where cm11_num = {0} and cm11_empresa = {1}", codigoPedido, codigoEmpresa);
            ExecutaQuery("delete from cm11a" + condicao);
            ExecutaQuery("delete from cm11b" + condicao);
            ExecutaQuery("delete from cm11_ac1" + condicao, true, true);
            ExecutaQuery("delete from cm11" + condicao);
        }
    }

    [DataContract]
    public class Item
    {
        [DataMember(Name = "sku", IsRequired = true)]
        public System.Int64 Sku { get; set; }

        [DataMember(Name = "quantity", IsRequired = true)]
        public System.Decimal Quant { get; set; }
    }

    [DataContract]
    public class ItemUnitPriceMap
    {
        [DataMember(Name = "sku", IsRequired = true)]
        public System.Int64 Sku { get; set; }

        [DataMember(Name = "unit_price", IsRequired = true)]
        public System.Decimal UnitPrice { get; set; }
    }

    /// <summary>
    /// The ERP purchase order a Scudra order id stands for, and whether it may still be removed.
    /// </summary>
    public class OrderErpOrderScudra
    {
        public long IdPedidoDorvaTro { get; set; }
        public int IdEmpresaPedidoSGLienar { get; set; }
        public string Situacao { get; set; }
        public List<string> Inconsistencias { get; set; } = new List<string>();

        public void RecuperaDadosErp(long id)
        {
            var dt = BaseModel.ExecutaQueryDT("select cm11_num, cm11_empresa, ifnull(cmd_num,'') as cmd_num from cm11 where cm11_num = " + id + " limit 1");
            if (dt == null || dt.Rows.Count == 0)
            {
                Inconsistencias.Add("Pedido " + id + " não encontrado.");
                return;
            }
            IdPedidoDorvaTro = Convert.ToInt64(dt.Rows[0]["cm11_num"]);
            IdEmpresaPedidoSGLienar = Convert.ToInt32(dt.Rows[0]["cm11_empresa"]);
            Situacao = Convert.ToString(dt.Rows[0]["cmd_num"]);
        }

        /// <summary>An order already received (cmd_num 'Baixado') is kept.</summary>
        public bool PermiteExclusao()
        {
            if (string.Equals(Situacao, "Baixado", StringComparison.OrdinalIgnoreCase))
                Inconsistencias.Add("Pedido " + IdPedidoDorvaTro + " já baixado, não pode ser excluído.");
            return Inconsistencias.Count == 0;
        }
    }
}
