/*
 * A transfer entry of a purchase order, built on Delivery and normally mapped to table `cm11`. Its
 * item-level Gravar writes one row to `cm11b` per SKU. That row links an origin order and company
 * to a generated order and branch, and the table name is switched only for the duration of the
 * call. TransferenciaExiste checks for a row with the same five keys so that Gravar targets the
 * existing row instead of adding another.
 */
using System;
using System.Data;
using System.Linq;
using System.Runtime.Serialization;
using System.Web;
using EvneNex.DB;
using EvneNex.Model;

namespace DorveTo.Model.Scudra
{
    [DataContract]
    public class Transfer : Delivery
    {
        [DataMember(Name = "shipping_date", IsRequired = false)]
        public System.String ShippingDate { get; set; }

        [DataMember(Name = "supplier_id", IsRequired = true)]
        public System.Int32 SupplierId { get; set; }

        [DataMember(Name = "supplier_type", IsRequired = true)]
        public System.String SupplierType { get; set; }

        /// <summary>
        /// The default mapping is `cm11` keyed by `cm11_num` without auto-increment; Gravar
        /// restores this table name when it finishes.
        /// </summary>
        public Transfer() : base()
        {
            IdAutoIncrement = false;
            NomeCampoId = "cm11_num";
            NomeTabela = "cm11";
        }

        /// <summary>
        /// OrderId and RecipientId are taken from the generated order before the existence check,
        /// because TransferenciaExiste reads them as the `pedido` and `filial` keys; this replaces
        /// the instance's own values.
        /// </summary>
        public bool Gravar(Item item, Delivery pedidoOrigem, Delivery pedidoGerado)
        {
            // The finally block restores `cm11` even when saving throws, so later saves on this
            // object hit the default table.
            NomeTabela = "cm11b";
            OrderId = pedidoGerado.OrderId;
            RecipientId = pedidoGerado.RecipientId;
            try
            {
                // Verifica se já existe registro na tabela da mudança pretendida. Em caso positivo atribui o SKU ao ID para sobrescrever o registro.
                if (TransferenciaExiste(item, pedidoOrigem))
                {
                    Id = item.Sku;
                }

                campos.Add(new EvneNex.Model.Campo("cm11_num", pedidoOrigem.OrderId, EvneNex.Model.TipoCampo.Integer));
                campos.Add(new EvneNex.Model.Campo("cm11_empresa", pedidoOrigem.RecipientId, EvneNex.Model.TipoCampo.Integer));
                campos.Add(new EvneNex.Model.Campo("es1_cod", item.Sku, EvneNex.Model.TipoCampo.Integer));
                campos.Add(new EvneNex.Model.Campo("quant", item.Quant, EvneNex.Model.TipoCampo.Decimal));
                campos.Add(new EvneNex.Model.Campo("tipo", "c", EvneNex.Model.TipoCampo.String));
                campos.Add(new EvneNex.Model.Campo("pedido", pedidoGerado.OrderId, EvneNex.Model.TipoCampo.Integer));
                campos.Add(new EvneNex.Model.Campo("filial", pedidoGerado.RecipientId, EvneNex.Model.TipoCampo.Integer));
                // The where clause uses the same five keys as TransferenciaExiste, so a repeated
                // call for the same item and orders targets one row.
                Salvar(this, string.Format("cm11_num = {0} and cm11_empresa = {1} and pedido = {2} and filial = {3} and es1_cod = {4}", pedidoOrigem.OrderId, pedidoOrigem.RecipientId, pedidoGerado.OrderId, pedidoGerado.RecipientId, item.Sku));

                // Failures surface as exceptions, so the method never returns false.
                return true;
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                NomeTabela = "cm11";
            }
        }


        private bool TransferenciaExiste(Item item, Delivery pedidoOrigem)
        {
            try
            {
                // OrderId and RecipientId here are the values Gravar copied from the generated
                // order; `limit 1` is enough because only presence matters.
                string csql = "select cm11_num" +
                              string.Format(" from cm11b") +
                              string.Format(" where cm11_num = {0} and cm11_empresa = {1} and pedido = {2} and filial = {3} and es1_cod = {4}", pedidoOrigem.OrderId, pedidoOrigem.RecipientId, OrderId, RecipientId, item.Sku) + " limit 1";
                using (IDbConnection conn = DBHelper.ConexaoBD(BancoConexao.Origem))
                {
                    using(IDataReader dr = DBHelper.RecuperaReader(csql, conn))
                    {
                        // True when at least one row matches.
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
