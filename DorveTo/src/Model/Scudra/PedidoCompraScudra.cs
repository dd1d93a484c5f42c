/*
 * Purchase-order payload read through DataContract names, with validation and saving built on it.
 * PossuiAtributosValidos appends a message to Inconsistencias for each failed rule and reports
 * success only when that list is empty. Gravar picks one of four save paths from DeliveryType and
 * the counts of Deliveries and Transfers; each path hands the writes to the Gravar methods of the
 * delivery and transfer items. Inconsistencias is shared by both methods and is never cleared, so
 * earlier messages remain. Both methods read Deliveries.Count, so a payload without deliveries
 * makes them throw.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using System.Web;
using static DorveTo.Model.Enums;
using DorveTo.Model.Processamentos;
using EvneNex.Model;

namespace DorveTo.Model.Scudra
{
    [DataContract]
    public class PedidoCompraScudra : BaseModel
    {
        // Enum para tipos de pedidos de compra.
        public enum TipoPedido
        {
            /// <summary>
            /// The value handed to the item saves: Comum for a lone unified delivery and for
            /// secondary records, Rateado for the first prorated delivery, and Unificado for a
            /// unified delivery that has transfers.
            /// </summary>
            Comum, Unificado, Rateado
        }

        [DataMember(Name = "billing_date", IsRequired = false)]
        public System.String BillingDate { get; set; }

        [DataMember(Name = "billing_days", IsRequired = false)]
        public System.Int32 BillingDays { get; set; }

        [DataMember(Name = "buyer_id", IsRequired = true)]
        public System.Int32 BuyerId { get; set; }

        [DataMember(Name = "created_on", IsRequired = true)]
        public System.String CreatedOn { get; set; }

        [DataMember(Name = "deliveries", IsRequired = true)]
        public IList<Delivery> Deliveries { get; set; }

        [DataMember(Name = "delivery_type", IsRequired = false)]
        public System.String DeliveryType { get; set; }

        [DataMember(Name = "form_of_payment_id", IsRequired = true)]
        public System.Int32 FormOfPaymentId { get; set; }

        [DataMember(Name = "freightage_cost", IsRequired = false)]
        public System.Decimal FreightageCost { get; set; }

        [DataMember(Name = "freightage_type", IsRequired = false)]
        public System.String FreightageType { get; set; }

        [DataMember(Name = "item_unit_price_map")]
        public List<ItemUnitPriceMap> ItemUnitPriceMap { get; set; }

        [DataMember(Name = "last_modified", IsRequired = false)]
        public System.String LastModified { get; set; }

        [DataMember(Name = "operation_id", IsRequired = false)]
        public System.Int32 OperationId { get; set; }

        [DataMember(Name = "status", IsRequired = false)]
        public System.String Status { get; set; }

        [DataMember(Name = "supplier_id", IsRequired = true)]
        public System.Int32 SupplierId { get; set; }

        [DataMember(Name = "transfers", IsRequired = false)]
        public IList<Transfer> Transfers { get; set; }

        [DataMember(Name = "subsidy", IsRequired = false)]
        public Subsidy Subsidy { get; set; }

        /// <summary>
        /// Excluded from serialization; it is filled by validation, and by Gravar when no save path
        /// matches.
        /// </summary>
        [IgnoreDataMember]
        public List<string> Inconsistencias { get; set; }

        public PedidoCompraScudra() : base()
        {
            Inconsistencias = new List<String>();
        }

        public bool PossuiAtributosValidos()
        {
            try
            {

                if (string.IsNullOrEmpty(BillingDate))
                    Inconsistencias.Add("Data de faturamento do pedido de compra não informada.");

                if (BuyerId == 0)
                    Inconsistencias.Add("Id do comprador não informado.");

                if (string.IsNullOrEmpty(CreatedOn))
                    Inconsistencias.Add("Data de criação do pedido não informada.");
                // Prorated or unified orders with an empty delivery list are rejected; for other
                // types this check is skipped.
                if (Deliveries.Count == 0 && (DeliveryType == "prorated" || DeliveryType == "unified"))
                    Inconsistencias.Add("Pedido rateado ou unificado e nenhuma entrega foi informada.");
                // A transfer order fails when Transfers is null or empty, or when any delivery is
                // present.
                if ((Transfers == null || Transfers.Count == 0 || (Deliveries.Count > 0)) && DeliveryType == "transfer")
                    Inconsistencias.Add("Pedido do tipo transferência não pode ter entregas e precisa ter pelo menos uma transferência.");
                if (FormOfPaymentId == 0)
                    Inconsistencias.Add("Condição de pagamento não informada.");
                // Transfer orders are exempt because each transfer carries its own SupplierId.
                if (SupplierId == 0 && DeliveryType != "transfer")
                    Inconsistencias.Add("Id do fornecedor não informado.");


                return (Inconsistencias.Count == 0);

            }
            catch (Exception)
            {
                throw;
            }

        }

        public bool Gravar()
        {
            try
            {
                // A null type becomes empty so that Contains cannot throw; matching by Contains
                // accepts any type text that includes the keyword.
                string tipoEntrega = DeliveryType ?? string.Empty;
                int qtdTransfers = Transfers == null ? 0 : Transfers.Count;
                // The tests run in order. A unified order with exactly one delivery takes the
                // plain path without transfers and the unified path with them. A prorated order
                // with any deliveries takes the prorated path whatever its transfers. A transfer
                // order needs no deliveries and at least one transfer. Anything else, such as
                // unified with two deliveries, adds a message and returns false.
                if (Deliveries.Count == 1 && tipoEntrega.Contains("unified") && qtdTransfers == 0)
                    GravarPedidoCompra();
                else if (Deliveries.Count > 0 && tipoEntrega.Contains("prorated"))
                    GravarPedidoCompraRateado();
                else if (qtdTransfers > 0 && Deliveries.Count == 1 && tipoEntrega.Contains("unified"))
                    GravarPedidoCompraUnificado();
                else if (Deliveries.Count == 0 && qtdTransfers > 0 && tipoEntrega.Contains("transfer"))
                    GravarPedidoCompraTransferencia();
                else
                {
                    Inconsistencias.Add("O pedido de compra não foi gravado por que não foi possível identificar qual o tipo de pedido enviado ('transfer', 'unified' ou 'prorated').");
                    return false;
                }

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }



        /// <summary>
        /// Shared save for the first delivery only, using the given order type and no origin
        /// delivery.
        /// </summary>
        private void GravarPedidoCompra(TipoPedido tipoPedido)
        {
            try
            {
                Delivery itemDelivery = Deliveries[0];
                // The billing date is the first ten characters of CreatedOn parsed as a date, plus
                // BillingDays, at midnight; with BillingDays 30 it falls 30 days after that date.
                // A CreatedOn shorter than ten characters, or not a date, throws.
                DateTime dataFaturamento = DateTime.Parse(CreatedOn.Substring(0, 10));
                dataFaturamento = dataFaturamento.AddDays(BillingDays);
                dataFaturamento = dataFaturamento.Date;
                // The formatted date has its quotes removed before it is passed on.
                itemDelivery.Gravar(clsGeral.Formata_Data(dataFaturamento.ToString(), "D").Replace("'", ""), BuyerId, FormOfPaymentId, SupplierId, ItemUnitPriceMap, tipoPedido, null, FreightageCost, FreightageType, Subsidy);
            }
            catch (Exception)
            {
                throw;
            }
        }

        private void GravarPedidoCompra()
        {
            try
            {
                GravarPedidoCompra(TipoPedido.Comum);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Grava o pedido de compra rateado.
        /// </summary>
        private void GravarPedidoCompraRateado()
        {
            try
            {
                foreach (var item in Deliveries)
                {
                    // The first delivery goes through the shared save as Rateado with the computed
                    // billing date; each later one is saved as Comum with the raw CreatedOn and
                    // the first delivery as its origin.
                    if (Deliveries.IndexOf(item) == 0)
                        GravarPedidoCompra(TipoPedido.Rateado);
                    else
                        item.Gravar(CreatedOn, BuyerId, FormOfPaymentId, SupplierId, ItemUnitPriceMap, TipoPedido.Comum, Deliveries[0], FreightageCost, FreightageType, Subsidy);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Grava o pedido de compra unificado.
        /// </summary>
        private void GravarPedidoCompraUnificado()
        {
            try
            {
                // The single delivery is saved before the transfers, which then reference it as
                // their origin.
                GravarPedidoCompra(TipoPedido.Unificado);
                foreach (var item in Transfers)
                {
                    // The supplier argument is derived from the transfer's SupplierId through
                    // Empresa.ObterCnpj and then Fornecedor.RecuperaCodigoPeloCnpj.
                    item.Gravar(CreatedOn, BuyerId, FormOfPaymentId, Fornecedor.RecuperaCodigoPeloCnpj(Empresa.ObterCnpj(item.SupplierId)), ItemUnitPriceMap, TipoPedido.Comum, Deliveries[0], FreightageCost, FreightageType, Subsidy);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        private void GravarPedidoCompraTransferencia()
        {
            try
            {
                foreach (var item in Transfers)
                {
                    // No origin delivery is passed here. Writes follow list order, and an
                    // exception stops the remaining transfers without this code undoing the
                    // earlier ones.
                    item.Gravar(CreatedOn, BuyerId, FormOfPaymentId, Fornecedor.RecuperaCodigoPeloCnpj(Empresa.ObterCnpj(item.SupplierId)), ItemUnitPriceMap, TipoPedido.Comum, FreightageCost, FreightageType, Subsidy);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
