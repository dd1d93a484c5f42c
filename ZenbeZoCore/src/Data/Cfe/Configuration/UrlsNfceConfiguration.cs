/*
 * Maps the URL entity to the keyless urls_nfce table, so EF Core reads its rows without tracking
 * them.
 */
using System.Reflection.Emit;

using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Metadata.Builders;

using ZenbeZo.Core.Data.Cfe.Entities;

namespace ZenbeZo.Core.Data.Cfe.Configuration;

internal class UrlsNfceConfiguration : IEntityTypeConfiguration<UrlsNfceEntity>
{
    public void Configure(EntityTypeBuilder<UrlsNfceEntity> builder)
    {
        builder.ToTable("urls_nfce");   
        
        builder.HasNoKey();
        
        builder.Property(e => e.Estado).HasColumnName("estado");
        
        builder.Property(e => e.Ambiente).HasColumnName("ambiente");
        
        // Qrcode and Consulta read from url_qrcode and url_consulta, unlike the other properties.
        builder.Property(e => e.Qrcode).HasColumnName("url_qrcode");
        
        builder.Property(e => e.Consulta).HasColumnName("url_consulta");
        
        builder.Property(e => e.VersaoQrCode).HasColumnName("versaoQrCode");
    }
}
