using System.Collections.Generic;
using DorveTo.DTO.Vendas;

namespace DorveTo.Interfaces.Vendas
{
    public interface IVendasRepository
    {
        void InserirDesconto(DescontoDto desconto);
        void InserirDescontos(List<DescontoDto> descontos);
    }
}
