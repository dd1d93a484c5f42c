using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ZenriVan.Models.CresceVendas.V2
{
    /// <summary>
    /// Classe para validacao de saldo de desconto, com as informações do carrinho e itens a serem adicionados
    /// </summary>
    [DataContract]
    public class CarrinhoDto
	{
		/// <summary>
		/// Registro do cliente
		/// </summary>
		[DataMember(Name = "registration")]
		public string Registro { get; set; }

		/// <summary>
		/// Itens do carrinho
		/// </summary>
		[DataMember(Name = "items")]
		public List<ItemDto> Itens { get; set; }
	}
}
