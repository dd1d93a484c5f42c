/*
 * Maps the entity to the keyless versao table, with EXECUCAO as its only mapped column.
 */
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Metadata.Builders;

using ZenbeZo.Core.Data.Cfe.Entities;

namespace ZenbeZo.Core.Data.Cfe.Configuration;

internal class VersaoConfiguration : IEntityTypeConfiguration<VersaoEntity>
{
    public void Configure(EntityTypeBuilder<VersaoEntity> builder)
    {
        builder.ToTable("versao");
        builder.HasNoKey();
        builder.Property(e => e.Execucao).HasColumnName("EXECUCAO");
    }
}
