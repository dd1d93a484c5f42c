/*
 * AutoMapper profile between DescontosLoja and DescontosLojaDto that lifts the interval and
 * discounts out of the nested Promocao.
 */
using AutoMapper;

namespace ZenriVan.Models.CresceVendas.V2
{
    public class DecontosLojaProfile : Profile
    {
        public DecontosLojaProfile()
        {
            // The DTO's Intervalo and Descontos come from src.Promocao, not from same-named source
            // members. ReverseMap also registers the DTO-to-DescontosLoja direction.
            CreateMap<DescontosLoja, DescontosLojaDto>()
                .ForMember(dest => dest.Intervalo, opt =>
                {
                    opt.MapFrom(src => src.Promocao.Intervalo);
                })
                .ForMember(dest => dest.Descontos, opt =>
                {
                    opt.MapFrom(src => src.Promocao.Descontos);
                })
                .ForMember(dest => dest.AdminUser, opt =>
                {
                    opt.MapFrom(src => src.AdminUser);
                })
                .ReverseMap();
        }
    }
}
