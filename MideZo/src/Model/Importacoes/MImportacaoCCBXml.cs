/*
 * Holds the header of an imported order: issuer CNPJ, branch, order number, issue date, payment
 * terms, notes and supplier code.
 */
using System;

namespace MideZo.Model.Importacoes
{
    class MImportacaoCCBXml
    {
        public string CNPJ { get; set; }
        /// <summary>
        /// Starts at -1 rather than 0 until a branch code is assigned.
        /// </summary>
        public int CodigoFilial { get; set; } = -1;
        public string NumeroPedido { get; set; }
        public DateTime DataEmissao { get; set; }
        public string CondicaoPagamento { get; set; }
        public string Observacao { get; set; }
        public Int64 CodigoFornecedor { get; set; }
    }
}
