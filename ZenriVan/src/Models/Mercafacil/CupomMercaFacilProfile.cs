/*
 * Registers the AutoMapper mappings between the receipt, item and payment models and their DTOs,
 * each with ReverseMap so the opposite direction is also configured. Members with matching names
 * map by convention. The custom rules rename the card brand fields, compute totals after discount,
 * split the sale timestamp into day and time, and build the coupon code from store, timestamp,
 * register and the numeric value of Rv.
 */
using AutoMapper;

namespace ZenriVan.Models.Mercafacil
{
    public class CupomMercaFacilProfile : Profile
    {
        public CupomMercaFacilProfile()
        {
            Map();
        }

        private void Map()
        {
            CreateMap<Pagamento, PagamentoDto>()
                .ForMember(dest => dest.NomeAdquirente, opt => opt.MapFrom(src => src.NomeBandeira))
                .ForMember(dest => dest.CodigoAdquirente, opt => opt.MapFrom(src => src.CodigoBandeira))
                .ForMember(dest => dest.MetodoPagamento, opt => opt.MapFrom(src => ToMetodoPagamento(src.TipoPagamento)))
                .ReverseMap();

            // Example: Total 10.00 and Desconto 1.50 give TotalComDesconto 8.50.
            CreateMap<ItemCupom, ItemCupomDto>()
                .ForMember(dest => dest.TotalComDesconto, opt => opt.MapFrom(src => src.Total - src.Desconto)).ReverseMap();

            CreateMap<Cupom, CupomDto>()
                .ForMember(dest => dest.CodigoPdv, opt => opt.MapFrom(src => src.Caixa))
                .ForMember(dest => dest.CodigoCupom, opt => opt.MapFrom(src =>ZenriVan.Services.CupomUnicoService.Construir(src.Loja,src.DataHora,src.Caixa,int.Parse(src.Rv))))
                .ForMember(dest => dest.Data, opt => opt.MapFrom(src => src.DataHora.Date))
                .ForMember(dest => dest.Hora, opt => opt.MapFrom(src => src.DataHora.ToString("HH:mm:ss")))
                .ReverseMap();
        }

        private string ToMetodoPagamento(Enums.TipoPagamento tipoPagamento)
        {
            switch (tipoPagamento)
            {
                case Enums.TipoPagamento.Dinheiro:
                    return "cash";
                case Enums.TipoPagamento.CartaoCredito:
                    return "credit";
                case Enums.TipoPagamento.CartaoDebito:
                    return "debit";
                case Enums.TipoPagamento.Cashback:
                    return "cashback";
                default:
                    return "other";
            }
        }
    }
}
