/*
 * One payment summary inside EnvioXML, copied from a Pagamentos entry: description, installments
 * and total amount.
 */
using System.Xml.Serialization;

namespace DorveTo.Model.CupomVerde
{
    public class comprovantesPagamento
    {
        public string descricao { get; set; }
        public int parcelas { get; set; }
        public decimal valorTotal { get; set; } 
    }
}
