/*
 * Declares loading the cancelled-coupon structure for a credentials type T with a parameterless
 * constructor.
 */
namespace ZenriVan.Interfaces
{
    public interface ICuponsCanceladosService
    {
        void CarregarEstrutura<T>()
            where T : IIntegracaoCredentials, new();
    }
}
