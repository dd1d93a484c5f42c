/*
 * Maps the transaction entity to the trans_mercafacil table for Entity Framework Core, binding
 * each property to a column by its exact name. The entity is keyless, so EF Core can read rows
 * through queries but does not track them and cannot insert, update or delete them through
 * SaveChanges.
 */
using System.Reflection.Emit;

using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Metadata.Builders;

using ZenbeZo.Core.Data.Cfe.Entities;

namespace ZenbeZo.Core.Data.Cfe.Configuration;

internal class TransMercafacilConfiguration : IEntityTypeConfiguration<TransMercafacilEntity>
{
    public void Configure(EntityTypeBuilder<TransMercafacilEntity> builder)
    {
        builder.ToTable("trans_mercafacil");
        
        builder.HasNoKey();
         
        // Id is an ordinary column here; with HasNoKey it does not identify rows for EF Core.
        builder.Property(e => e.Id).HasColumnName("ID");
         
        // The only property whose column name differs from its own: Integracao reads
        // nome_integracao.
        builder.Property(e => e.Integracao).HasColumnName("nome_integracao");
         
        builder.Property(e => e.Nrv).HasColumnName("nrv");
         
        builder.Property(e => e.Caixa).HasColumnName("caixa");
         
        builder.Property(e => e.Serie).HasColumnName("serie");
         
        builder.Property(e => e.Filial).HasColumnName("filial");
         
        builder.Property(e => e.DtData).HasColumnName("dtData");
         
        builder.Property(e => e.IdCliente).HasColumnName("idCliente");
         
        builder.Property(e => e.IdTransacao).HasColumnName("idTransacao");
         
        // Column names keep their mixed-case spelling, for example VDescTotal maps to vDescTotal,
        // so a renamed column must be changed here too.
        builder.Property(e => e.VDescTotal).HasColumnName("vDescTotal");
         
        builder.Property(e => e.VDescAbsolut).HasColumnName("vDescAbsolut");
         
        builder.Property(e => e.Confirmado).HasColumnName("confirmado");
         
        builder.Property(e => e.Cancelado).HasColumnName("cancelado");
         
        builder.Property(e => e.Pendente).HasColumnName("pendente");
         
        builder.Property(e => e.VDescPagamento).HasColumnName("vDescPagamento");
         
        builder.Property(e => e.Loyalty).HasColumnName("loyalty");
         
        builder.Property(e => e.MsgCupom).HasColumnName("msgCupom");
         
         
    }
}
