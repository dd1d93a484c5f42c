namespace ZenriVan.Interfaces.CresceVendas
{
    public interface IPromocoesService
    {
        bool ProcessarPromocoes(int filial);
    }
}
