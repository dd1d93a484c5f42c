using System.Collections.Generic;
using DorveTo.DTO.Vendas;
using DorveTo.Interfaces.Vendas;
namespace DorveTo.Services.Vendas
{
	/// <summary>
	/// Serviço de vendas que gerencia operações de negócio
	/// </summary>
	public class VendasService : IVendasService
	{
		private readonly IVendasRepository _vendasRepository;

		/// <summary>
		/// Construtor do serviço de vendas
		/// </summary>
		public VendasService(IVendasRepository vendasRepository)
		{
			_vendasRepository = vendasRepository;
		}

		public void InserirDesconto(DescontoDto desconto)
		{
			_vendasRepository.InserirDesconto(desconto);
		}

		/// <summary>
		/// Insere múltiplos itens de desconto
		/// </summary>
		/// <param name="descontos">Lista de itens de desconto a serem inseridos</param>
		public void InserirDescontos(List<DescontoDto> descontos)
		{
			_vendasRepository.InserirDescontos(descontos);
		}


	}
}
