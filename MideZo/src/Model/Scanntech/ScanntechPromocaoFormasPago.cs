/*
 * DataContract shape for a promotion's payment method. It binds the payment type code,
 * description, currency code and list of bines to the Spanish JSON keys named in each DataMember.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace MideZo.Model.Scanntech
{
    [DataContract]
    public class ScanntechPromocaoFormasPago
    {
        [DataMember(Name = "codigoTipoPago")]
        public int CodigoTipoPagamento { get; set; }
        [DataMember(Name = "descripcion")]
        public string Descricao { get; set; }
        [DataMember(Name = "codigoMoneda")]
        public string CodigoMoeda { get; set; }
        [DataMember(Name = "bines")]
        public List<string> Bins { get; set; }
    }
}
