using System.Collections.Generic;
using DorveTo.DTO.Vendas;

namespace DorveTo.Interfaces.Vendas
{
    public interface IVendasService
    {
        void InserirDesconto(DescontoDto desconto);
        void InserirDescontos(List<DescontoDto> descontos);
    }
}
