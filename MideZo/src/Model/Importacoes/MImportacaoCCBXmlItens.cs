/*
 * Holds one imported order line: barcode, product code, description, quantity and unit price.
 */
using System;

namespace MideZo.Model.Importacoes
{
    class MImportacaoCCBXmlItens
    {
        public string CodigoBarras { get; set; }
        public Int64 CodigoProduto { get; set; }
        public string Descricao { get; set; }
        public decimal Quantidade { get; set; }
        public decimal ValorUnitario { get; set; }
    }
}
