using RenveLio.Web.DependencyInjection;
using Xunit;

namespace Linear.Tests.RenveLioDI
{
    public interface IRelogio { int Hora(); }
    public class Relogio : IRelogio { public int Hora() => 7; }
    public class Agenda
    {
        public IRelogio Relogio { get; }
        public Agenda(IRelogio relogio) { Relogio = relogio; }
    }

    public class Configurador
    {
        public void ConfigureServices(IServiceCollection services)
        {
            services.AddSingleton<IRelogio, Relogio>();
            services.AddTransient<Agenda>();
        }
    }

    public class ServiceCollectionTests
    {
        [Fact]
        public void UseConfiguration_InjetaDependenciaRegistradaNoConstrutor()
        {
            ServiceCollection.DisposeSingletonService();
            ServicesConfiguration.UseConfiguration<Configurador>();
            try
            {
                var agenda = ServiceCollection.ServiceInstance.Resolve<Agenda>();
                Assert.Equal(7, agenda.Relogio.Hora());
                Assert.Same(agenda.Relogio, ServiceCollection.ServiceInstance.Resolve<Agenda>().Relogio);
            }
            finally { ServiceCollection.DisposeSingletonService(); }
        }
    }
}
