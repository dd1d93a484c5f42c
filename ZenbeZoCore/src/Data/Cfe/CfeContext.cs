using Microsoft.EntityFrameworkCore;
using ZenbeZo.Core.Data.Cfe.Entities;

namespace ZenbeZo.Core.Data.Cfe;

/// <summary>
/// The register's cfe database. The host chooses the provider and connection in the options;
/// the table mappings are the configurations of Data/Cfe/Configuration.
/// </summary>
public class CfeContext : DbContext
{
    public CfeContext(DbContextOptions<CfeContext> options) : base(options)
    {
    }

    public DbSet<TransMercafacilEntity> TransMercafacil => Set<TransMercafacilEntity>();
    public DbSet<UrlsNfceEntity> UrlsNfce => Set<UrlsNfceEntity>();
    public DbSet<VendaPrazoEntity> VendaPrazo => Set<VendaPrazoEntity>();
    public DbSet<VersaoEntity> Versao => Set<VersaoEntity>();

    protected override void OnModelCreating(ModelBuilder modelBuilder)
    {
        modelBuilder.ApplyConfigurationsFromAssembly(typeof(CfeContext).Assembly);
    }
}
