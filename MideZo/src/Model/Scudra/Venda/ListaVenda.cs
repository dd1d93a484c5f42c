/*
 * Top-level payload for the sales PUT, serialising the sales under an items key.
 */
namespace MideZo.Model.Scudra.Venda
{
    using System.Collections.Generic;
    using System.Runtime.Serialization;

    [DataContract]
    public class ListaVenda
    {
        [DataMember(Name = "items")]
        public IList<VendaScudra> Items { get; set; }

        public ListaVenda()
        {
            this.Items = new List<VendaScudra>();
        }

        /// <summary>
        /// Keeps the given list itself rather than a copy.
        /// </summary>
        public ListaVenda(List<VendaScudra> vendas)
        {
            this.Items = vendas;
        }
    }
}
