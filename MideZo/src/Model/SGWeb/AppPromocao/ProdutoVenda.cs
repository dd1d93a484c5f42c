/*
 * Holds one sold item as plain data: description, ERP reference, barcode, quantity, unit price,
 * discount total, line total and flags for exclusive discount and cancellation.
 */
using System;


namespace MideZo.Model.SGWeb.AppPromocao
{
    /// <summary>
    /// Classe de produto venda
    /// </summary>
    public class ProdutoVenda
    {
        public string descricaoVenda { get; set; }
        public Int64 codigoReferenciaERP { get; set; }
        public string codigoBarras { get; set; }
        public decimal quantidade { get; set; }
        public decimal precoUnitario { get; set; }
        public decimal totalDesconto { get; set; }
        public decimal total { get; set; }
        public bool descontoExclusivo { get; set; }
        public bool cancelado { get; set; }
    }
}
