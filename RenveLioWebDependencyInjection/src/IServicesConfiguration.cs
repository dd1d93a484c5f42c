/*
 * Marker interface with no members, implemented by ServicesConfiguration.
 */
namespace RenveLio.Web.DependencyInjection
{
    public interface IServicesConfiguration
    {
    }
}
