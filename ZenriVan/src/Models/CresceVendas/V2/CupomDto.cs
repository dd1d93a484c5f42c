/*
 * Defines the coupon payload sent to CresceVendas and an AutoMapper profile that builds it from a
 * sale. Mapping a Cupom to CupomDto takes the payment block from that same Cupom through the
 * PagamentoDto map, which maps each Pagamento to a FinalizadoraDto, and items go through the
 * ItemCupom map. Discounts are fetched through IConclusaoVendaService each time a coupon is
 * mapped, so Map needs that service.
 */
using Newtonsoft.Json;
using System.Collections.Generic;
using System.Runtime.Serialization;
using AutoMapper;
using SimpleInjector;
using ZenriVan.Interfaces.CresceVendas;
using ZenriVan.Services;
using ZenriVan.Enums;

namespace ZenriVan.Models.CresceVendas.V2
{
    /// <summary>
    /// Classe para envio do cupom
    /// </summary>
    [DataContract]
    public class CupomDto
    {
		/// <summary>
		/// Registro do Cliente 
		/// </summary>
		[DataMember(Name = "registration")]
		public string Registro { get; set; }

		/// <summary>
		/// Informações de cada venda
		/// </summary>
		[DataMember(Name = "payment")]
		public PagamentoDto Pagamento { get; set; }

		/// <summary>
		/// Descontos aplicados a venda
		/// </summary>
		[DataMember(Name = "discounts")]
		public List<DescontoDto> Descontos { get; set; }

		/// <summary>
		/// Itens comprados
		/// </summary>
		[DataMember(Name = "items")]
		public List<ItemDto> Itens { get; set; }

		/// <summary>
		/// Código da loja
		/// </summary>
		[JsonIgnore]
		public int Loja { get; set; }
	}
    /// <summary>
    /// Only the two public constructors call Map; the internal parameterless one leaves the profile
    /// with no maps.
    /// </summary>
    public class CupomCresceVendasProfile : Profile
    {
        /// <summary>
        /// Apenas o Container.GetInstance pode criar instância diante injeção de dependência
        /// </summary>
        internal CupomCresceVendasProfile() { }

        public CupomCresceVendasProfile(IConclusaoVendaService conclusaoVendaService)
        {
            Map(conclusaoVendaService);
        }

        public CupomCresceVendasProfile(Container container)
        {
            // Resolves the service from the SimpleInjector container once, at construction, and
            // reuses it for every later mapping.
            Map(container.GetInstance<IConclusaoVendaService>());
        }

        private void Map(IConclusaoVendaService conclusaoVendaService)
        {
            // Installments and BIN depend on the converted payment type, so EnumConverter runs
            // inside each of those member mappings; ReverseMap also registers the
            // FinalizadoraDto-to-Pagamento direction.
            CreateMap<Pagamento, FinalizadoraDto>()
            .ForMember(dest => dest.IdFinalizadora, opt => opt.MapFrom(src => EnumConverter(src.TipoPagamento)))
            .ForMember(dest => dest.Valor, opt => opt.MapFrom(src => src.Valor))
            .ForMember(dest => dest.Parcelas, opt => opt.MapFrom(src => PrepararParcelamentos(src.Parcelamentos, EnumConverter(src.TipoPagamento))))
            .ForMember(dest => dest.Bin, opt => opt.MapFrom(src => PrepararBin(src.Bin, EnumConverter(src.TipoPagamento))))
            .ReverseMap();

            // Coupon uses only the date part of DataHora, plus store, register and Rv parsed with
            // int.Parse, so a non-numeric or too large Rv throws during mapping. Data keeps the
            // full timestamp, and Total takes the discounted total.
            CreateMap<Cupom, PagamentoDto>()
            .ForMember(dest => dest.Coupon, opt => opt.MapFrom(src => CupomUnicoService.Construir(src.Loja, src.DataHora.Date, src.Caixa, int.Parse(src.Rv))))
            .ForMember(dest => dest.Total, opt => opt.MapFrom(src => src.TotalComDesconto))
            .ForMember(dest => dest.Finalizadoras, opt => opt.MapFrom(src => src.Pagamentos))
            .ForMember(dest => dest.Data, opt => opt.MapFrom(src => src.DataHora))
            .ReverseMap();

            // Barcodes are left-padded with zeros to 14 characters, e.g. "7891000" becomes
            // "00000007891000"; a code 14 or more characters long is kept as is.
            CreateMap<ItemCupom, ItemDto>()
            .ForMember(dest => dest.Codigo, opt => opt.MapFrom(src => src.CodigoBarras.PadLeft(14, '0')))
            .ForMember(dest => dest.Categoria, opt => opt.MapFrom(src => src.Familia))
            .ForMember(dest => dest.Subcategoria, opt => opt.MapFrom(src => src.Departamento))
            .ForMember(dest => dest.NomeProduto, opt => opt.MapFrom(src => src.Nome))
            .ForMember(dest => dest.TipoUnidade, opt => opt.MapFrom(src => src.UnidadeMedida))
            .ForMember(dest => dest.ValorUntario, opt => opt.MapFrom(src => src.ValorUnitario))
            .ForMember(dest => dest.Quantidade, opt => opt.MapFrom(src => src.Quantidade))
            .ForMember(dest => dest.TotalValue, opt => opt.MapFrom(src => src.Total))
            .ReverseMap();

            // Pagamento maps the whole Cupom through the PagamentoDto map above. Descontos calls
            // BuscarDescontos with store, DataHora, Rv and register for every coupon mapped. Loja
            // is copied, but Newtonsoft skips it because of JsonIgnore.
            CreateMap<Cupom, CupomDto>()
            .ForMember(dest => dest.Registro, opt => opt.MapFrom(src => src.Cpf))
            .ForMember(dest => dest.Pagamento, opt => opt.MapFrom(src => src))
            .ForMember(dest => dest.Descontos, opt => opt.MapFrom(src => conclusaoVendaService.BuscarDescontos(src.Loja, src.DataHora, src.Rv, src.Caixa)))
            .ForMember(dest => dest.Itens, opt => opt.MapFrom(src => src.Itens))
            .ForMember(dest => dest.Loja, opt => opt.MapFrom(src => src.Loja))
            .ReverseMap();
        }


        /// <summary>
        /// Cashback, Outros and any value without its own case all become
        /// FinalizadoraCresceVendas.Outros.
        /// </summary>
        private FinalizadoraCresceVendas EnumConverter(TipoPagamento tipoPagamento)
        {
            switch (tipoPagamento)
            {
                case TipoPagamento.Dinheiro:
                    return FinalizadoraCresceVendas.Dinheiro;
                case TipoPagamento.Cheque:
                    return FinalizadoraCresceVendas.Cheque;
                case TipoPagamento.CartaoCredito:
                    return FinalizadoraCresceVendas.CartaoCredito;
                case TipoPagamento.CartaoDebito:
                    return FinalizadoraCresceVendas.CartaoDebito;
                case TipoPagamento.VoucherRefeicao:
                    return FinalizadoraCresceVendas.Refeicao;
                case TipoPagamento.Pix:
                    return FinalizadoraCresceVendas.Pix;
                case TipoPagamento.CarteiraDigital:
                    return FinalizadoraCresceVendas.CarteiraDigital;
                case TipoPagamento.Cashback:
                case TipoPagamento.Outros:
                default:
                    return FinalizadoraCresceVendas.Outros;
            }
        }

        /// <summary>
        /// Passes the installment count through only for credit card, debit card and meal voucher;
        /// every other type yields null, e.g. cash with 3 installments maps to null.
        /// </summary>
        private int? PrepararParcelamentos(int parcelas, FinalizadoraCresceVendas tipoPagamento)
        {
            if (tipoPagamento == FinalizadoraCresceVendas.CartaoCredito || tipoPagamento == FinalizadoraCresceVendas.CartaoDebito
                || tipoPagamento == FinalizadoraCresceVendas.Refeicao)
                return parcelas;

            return null;
        }

        /// <summary>
        /// Uses the same three types as PrepararParcelamentos: a null, empty or whitespace BIN
        /// becomes "123456", any other BIN is returned unchanged, and all other types get null.
        /// </summary>
        private string PrepararBin(string bin, FinalizadoraCresceVendas tipoPagamento)
        {
            if (tipoPagamento == FinalizadoraCresceVendas.CartaoCredito || tipoPagamento == FinalizadoraCresceVendas.CartaoDebito
                || tipoPagamento == FinalizadoraCresceVendas.Refeicao)
                return string.IsNullOrWhiteSpace(bin) ? "123456" : bin;

            return null;
        }
    }

}
