/*
 * Sale data used for the CupomVerde upload: payments, the operator, and the DadosRV record
 * carrying idCupomVerde. The constructor creates all three, so a new instance never has them null.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace DorveTo.Model.CupomVerde.TagLinear
{
    public class DadosLinear
    {
        public DadosLinear()
        {
            var pagamentos = new List<Pagamentos>();
            this.Pagamentos = pagamentos;
            var operador = new Operador();
            this.Operador = operador;
            var dadosRV = new DadosRV();
            this.DadosRV = dadosRV;
        }
        /// <summary>
        /// With XmlSerializer, XmlElement on a list writes each item as its own element with no
        /// wrapper; the empty name falls back to the member name.
        /// </summary>
        [XmlElement("")]
        public List<Pagamentos> Pagamentos { get; set; }
        public Operador Operador { get; set; }
        public DadosRV DadosRV { get; set; }
    }

    public class DadosRV
    {
        public long NRV { get; set; }
        public int Caixa { get; set; }
        public string DataRvMov { get; set; }
        public string idCupomVerde { get; set; }
        
    }

    public class Operador
    {
        public int codinterno { get; set; }
    }

    public class Pagamentos
    {
        /// <summary>
        /// Serialized as an attribute of each payment element instead of a child element.
        /// </summary>
        [XmlAttribute]
        public int nPgto { get; set; }
        public int codfin { get; set; }
        public string nome { get; set; }
        public decimal valor { get; set; }
        public int Parcelas { get; set; }
        
    }

}
