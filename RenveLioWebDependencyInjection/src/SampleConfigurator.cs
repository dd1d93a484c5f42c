/*
 * Empty configurator with the ConfigureServices shape that ServicesConfiguration invokes.
 */
namespace RenveLio.Web.DependencyInjection
{
    internal class SampleConfigurator
    {
        public void ConfigureServices(IServiceCollection serviceCollection)
        {
        }
    }
}
