/*
 * Declares read-only access to an integration's credentials of any type T.
 */
namespace ZenriVan.Interfaces
{
    public interface IIntegracaoWithCredentials<T>
    {
        T Credentials { get; }
    }

}
