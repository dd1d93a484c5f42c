/*
 * Maps the credit-sale entity to the VENDA_PRAZO table for Entity Framework Core, with each
 * property bound to an upper-case column of the same letters, except ConvNomeEmp. The entity is
 * keyless, so its rows are read-only to EF Core and are never tracked.
 */
using System.Reflection.Emit;

using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Metadata.Builders;

using ZenbeZo.Core.Data.Cfe.Entities;

namespace ZenbeZo.Core.Data.Cfe.Configuration;

internal class VendaPrazoConfiguration : IEntityTypeConfiguration<VendaPrazoEntity>
{
    public void Configure(EntityTypeBuilder<VendaPrazoEntity> builder)
    {
        builder.ToTable("VENDA_PRAZO");
        
        builder.HasNoKey();
        
        // ID is mapped as a plain column and does not serve as a key.
        builder.Property(e => e.Id).HasColumnName("ID");
        
        builder.Property(e => e.Nrv).HasColumnName("NRV");
        
        builder.Property(e => e.Data).HasColumnName("DATA");
        
        builder.Property(e => e.Idmpcfe).HasColumnName("IDMPCFE");
        
        builder.Property(e => e.Convidfin).HasColumnName("CONVIDFIN");
        
        builder.Property(e => e.Convidfinvalor).HasColumnName("CONVIDFINVALOR");
        
        // Convvalor and Valorconv are separate columns with the same letters reordered; mixing
        // them up reads the wrong value.
        builder.Property(e => e.Convvalor).HasColumnName("CONVVALOR");
        
        builder.Property(e => e.Convimprimir).HasColumnName("CONVIMPRIMIR");
        
        builder.Property(e => e.Valorconv).HasColumnName("VALORCONV");
        
        builder.Property(e => e.Convnomecli).HasColumnName("CONVNOMECLI");
        
        builder.Property(e => e.Convcnpjcpf).HasColumnName("CONVCNPJCPF");
        
        builder.Property(e => e.Convcodinterno).HasColumnName("CONVCODINTERNO");
        
        builder.Property(e => e.Convlimite).HasColumnName("CONVLIMITE");
        
        builder.Property(e => e.Convcod).HasColumnName("CONVCOD");
        
        builder.Property(e => e.Convcodchq).HasColumnName("CONVCODCHQ");
        
        builder.Property(e => e.Convdatavenc).HasColumnName("CONVDATAVENC");
        
        builder.Property(e => e.Convndoc).HasColumnName("CONVNDOC");
        
        builder.Property(e => e.Convend).HasColumnName("CONVEND");
        
        // VALORCONVJUROS is another value column, distinct from both VALORCONV and CONVVALOR.
        builder.Property(e => e.Valorconvjuros).HasColumnName("VALORCONVJUROS");
        
        builder.Property(e => e.Senhacli).HasColumnName("SENHACLI");
        
        builder.Property(e => e.Conveniogerarrv).HasColumnName("CONVENIOGERARRV");
        
        builder.Property(e => e.Convchqoprlib).HasColumnName("CONVCHQOPRLIB");
        
        builder.Property(e => e.Convsaldodevedor).HasColumnName("CONVSALDODEVEDOR");
        
        // The only column here in mixed case; the name is passed exactly as it is spelled.
        builder.Property(e => e.ConvNomeEmp).HasColumnName("ConvNomeEmp");
         
         
        
    }

}
