/*
 * Singleton entries cache one instance; Transient entries build a new one on each resolve.
 */
namespace RenveLio.Web.DependencyInjection
{
    public enum ServiceCollectionLifetime
    {
        Singleton,
        Transient
    }
}
