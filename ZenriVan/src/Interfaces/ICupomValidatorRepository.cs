using System;

namespace ZenriVan.Interfaces
{
    public interface ICupomValidatorRepository
    {
        bool MesContemVenda(int loja, DateTime mesAno);
        bool VendaExiste(int loja, DateTime data, int caixa, int cupom);
    }
}
