/*
 * Defines the AutoMapper maps that turn a point-of-sale receipt (Cupom), its items and its
 * payments into the request DTOs, filling some fields with fixed values or defaults. Some fields
 * can't come from the receipt itself, so private helpers query side tables by store, date, receipt
 * number and register. Those tables are checked for existence first. Every helper catches and logs
 * database errors and returns a fallback value instead of failing the mapping. Item discounts are
 * filled by a nested resolver, so the caller must pass the source Cupom under the "Cupom" key in
 * the mapping options. If that key is missing, item mapping fails.
 */
using AutoMapper;
using ZenriVan.Enums;
using ZenriVan.Services;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using EvneNex.DB;

namespace ZenriVan.Models.iDever.Requests
{
    public class CupomIdeverProfile : Profile
    {
        public CupomIdeverProfile()
        {

            // CodigoInterno takes the numeric value of the payment type enum, and FormaPagamento
            // takes its member name, so both describe the same TipoPagamento.
            CreateMap<Pagamento, CupomDto.FormaPagamentoDados>()
                .ForMember( dest => dest.CodigoInterno, opt => opt.MapFrom(src => Convert.ToInt32(src.TipoPagamento)))
                .ForMember(dest => dest.Valor, opt => opt.MapFrom(src => src.Valor))
                .ForMember(dest => dest.FormaPagamento, opt => opt.MapFrom(src => src.TipoPagamento.ToString()))
                .ReverseMap();

            // CodigoAcesso is left-padded with zeros to 14 characters, so "7891234" becomes
            // "00000007891234". VlrTotal is net of discount, so a Total of 10.00 with a Desconto
            // of 1.50 maps to 8.50. VlrCusto is always sent as 0.
            CreateMap<ItemCupom, CupomItemDto>()
                .ForMember(dest => dest.CodigoAcesso, opt => opt.MapFrom(src => src.CodigoBarras.PadLeft(14, '0')))
                .ForMember(dest => dest.NomeProduto, opt => opt.MapFrom(src => src.Nome))
                .ForMember(dest => dest.VlrCusto, opt => opt.MapFrom(src => 0))
                .ForMember(dest => dest.VlrUnitario, opt => opt.MapFrom(src => src.ValorUnitario))
                .ForMember(dest => dest.Qtd, opt => opt.MapFrom(src => src.Quantidade))
                .ForMember(dest => dest.VlrDesconto, opt => opt.MapFrom(src => src.Desconto))
                .ForMember(dest => dest.VlrTotal, opt => opt.MapFrom(src => src.Total - src.Desconto))
                .ForMember(dest => dest.Descontos, opt => opt.MapFrom<DescontosResolver>())
                .ReverseMap();

            // Rv is the receipt number as a string. int.Parse turns it into the unique identifier
            // here, and nothing in this class catches a FormatException from that call. Null NumNf
            // or SerieNf becomes -1, a null or empty Cpf becomes eleven zeros, a null ChaveNf
            // becomes "0", and any TipoVenda other than Efetiva is sent as "C". The voucher,
            // digital-receipt and surcharge fields run the helpers below, which open their own
            // database connections, once per mapped receipt.
            CreateMap<Cupom, CupomDto>()
                .ForMember(dest => dest.IdentCupom, opt => opt.MapFrom(src => CupomUnicoService.Construir(src.Loja, src.DataHora.Date, src.Caixa, int.Parse( src.Rv))))
                .ForMember(dest => dest.FormasPagamento, opt => opt.MapFrom(src => src.Pagamentos))
                .ForMember(dest => dest.DtaCupom, opt => opt.MapFrom(src => src.DataHora))
                .ForMember(dest => dest.Canal, opt => opt.MapFrom(src => "PDV"))
                .ForMember(dest => dest.CupomItem, opt => opt.MapFrom(src => src.Itens))
                .ForMember(dest => dest.IdentEmpresa, opt => opt.MapFrom(src => src.Loja))
                .ForMember(dest => dest.NroNf, opt => opt.MapFrom(src => src.NumNf ?? -1))
                .ForMember(dest => dest.SerieNf, opt => opt.MapFrom(src => src.SerieNf ?? -1))
                .ForMember(dest => dest.CpfCnpj, opt => opt.MapFrom(src => string.IsNullOrEmpty(src.Cpf) ? "00000000000" : src.Cpf))
                .ForMember(dest => dest.Operacao, opt => opt.MapFrom(src => src.TipoVenda == TipoVenda.Efetiva ? "V" : "C"))
                .ForMember(dest => dest.Operador, opt => opt.MapFrom(src => src.NomeOperador))
                .ForMember(dest => dest.ProcessouDesconto, opt => opt.MapFrom(src => src.ProcessouDesconto))
                .ForMember(dest => dest.TipoDoc, opt => opt.MapFrom(src => src.TipoDocumento.ToString()))
                .ForMember(dest => dest.CodInternoOperador, opt => opt.MapFrom(src => src.CodigoOperador))
                .ForMember(dest => dest.NroPDV, opt => opt.MapFrom(src => src.Caixa))
                .ForMember(dest => dest.VoucherAplicadoCompra, opt => opt.MapFrom(src => BuscarVoucherAplicado(src.Loja, src.DataHora, src.Rv, src.Caixa)))
                .ForMember(dest => dest.VouchersUtilizados, opt => opt.MapFrom(src => BuscarVoucherUtilizado(src.Loja, src.DataHora, src.Rv, src.Caixa)))
                .ForMember(dest => dest.OutrosAcrescimos, opt => opt.MapFrom(src => CalcularAcrescimos(src.Itens)))
                .ForMember(dest => dest.Troco, opt => opt.MapFrom(src => src.Troco))
                .ForMember(dest => dest.NroExtrato, opt => opt.MapFrom(src => src.Rv))
                .ForMember(dest => dest.NroSat, opt => opt.MapFrom(src => src.NumSat))
                .ForMember(dest => dest.NroChave, opt => opt.MapFrom(src => src.ChaveNf ?? "0"))
                .ForMember(dest => dest.CupomDigital, opt => opt.MapFrom(src => BuscarCupomDigital(src.Loja, src.DataHora, src.Rv, src.Caixa)))
                .ReverseMap()
                .ForAllOtherMembers(x => x.Ignore());
        }

        /// <summary>
        /// Returns the cupom_digital flag of the first matching row. It returns false when the
        /// table is absent, no row matches, or any error occurs, including a non-numeric receipt
        /// number in long.Parse.
        /// </summary>
        private bool BuscarCupomDigital(int filial, DateTime data, string cupom, int caixa)
        {
            try
            {
                using (IDbConnection transConn = DBHelper.ConexaoBD(BancoConexao.BDDados))
                {
                    if (!DBHelper.TabelaExistente("cupomdigital_idever"))
                    {
                        return false;
                    }
                    else
                    {
                        // The date is written as yyyy-MM-dd, so only the calendar day of DataHora
                        // takes part in the match.
                        using (IDataReader dr = DBHelper.RecuperaReader("select cupom_digital from cupomdigital_idever " +
                            $"where data = '{data:yyyy-MM-dd}' and rv = {long.Parse(cupom)} and caixa = {caixa} and loja = {filial}", transConn, -1))
                        {
                            // The loop returns on its first pass, so at most one row is read.
                            while (dr.Read())
                            {
                                return Convert.ToBoolean(dr["cupom_digital"]);
                            }

                        }
                    }

                }


            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
            }
            return false;
        }

        /// <summary>
        /// Static so the nested DescontosResolver can call it without an instance of the profile.
        /// It returns every matching (tipo, valor) row as a discount, or an empty list when the
        /// table is absent.
        /// </summary>
        private static List<CupomItemDto.Desconto> BuscarDescontos(int filial, DateTime data, string cupom, int caixa)
        {
            List<CupomItemDto.Desconto> descontos = new List<CupomItemDto.Desconto>();

            try
            {
                using (IDbConnection transConn = DBHelper.ConexaoBD(BancoConexao.BDDados))
                {
                    if (!DBHelper.TabelaExistente("descontos_idever"))
                    {
                        return descontos;
                    }
                    else
                    {
                        using (IDataReader dr = DBHelper.RecuperaReader("select tipo, valor from descontos_idever " +
                            $"where data = '{data:yyyy-MM-dd}' and rv = {long.Parse(cupom)} and caixa = {caixa} and loja = {filial}", transConn, -1))
                        {
                            while (dr.Read())
                            {
                                // The cast needs valor to come back as decimal. Otherwise the
                                // exception is logged and the list is returned with only the rows
                                // already added.
                                descontos.Add(new CupomItemDto.Desconto() { Tipo = dr["tipo"].ToString(), Valor = (decimal)dr["valor"] });
                            }

                        }
                    }

                }


            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
            }
            return descontos;
        }
        /// <summary>
        /// Reads voucher_aplicado from the first matching row. It returns null when the table is
        /// absent, no row matches, or an error occurs.
        /// </summary>
        private string BuscarVoucherAplicado(int filial, DateTime data, string cupom, int caixa)
        {
            try
            {
                using (IDbConnection transConn = DBHelper.ConexaoBD(BancoConexao.BDDados))
                {
                    if (!DBHelper.TabelaExistente("vouchers_idever"))
                    {
                        return null;
                    }
                    else
                    {
                        using (IDataReader dr = DBHelper.RecuperaReader("select * from vouchers_idever " +
                            $"where data = '{data:yyyy-MM-dd}' and rv = {long.Parse(cupom)} and caixa = {caixa} and loja = {filial}", transConn, -1))
                        {
                            while (dr.Read())
                            {
                                return dr["voucher_aplicado"].ToString();
                            }

                        }
                    }

                }


            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
            }
            return null;
        }

        /// <summary>
        /// Only rows with a code_promocao are considered. It returns null when the table is absent
        /// or no row matches, and otherwise a list with one entry per row. After an error it
        /// returns the entries collected so far, which may be an empty list.
        /// </summary>
        private List<CupomDto.VoucherUtilizado> BuscarVoucherUtilizado(int filial, DateTime data, string cupom, int caixa)
        {
            List<CupomDto.VoucherUtilizado> vouchers = new List<CupomDto.VoucherUtilizado>();
            try
            {
                using (IDbConnection transConn = DBHelper.ConexaoBD(BancoConexao.BDDados))
                {
                    if (!DBHelper.TabelaExistente("vouchers_idever"))
                    {
                        return null;
                    }
                    else
                    {
                        using (IDataReader dr = DBHelper.RecuperaReader("select * from vouchers_idever " +
                            $"where data = '{data:yyyy-MM-dd}' and rv = {long.Parse(cupom)} and caixa = {caixa} and loja = {filial} " +
                            $"and code_promocao is not null", transConn, -1))
                        {
                            if (!DBHelper.HasRow(dr))
                            {
                                return null;
                            }

                            while (dr.Read())
                            {
                                var voucher = new CupomDto.VoucherUtilizado();
                                // Convert.ToInt32 requires code_promocao to be convertible to an
                                // integer. A failure here stops the loop, and the exception is
                                // caught below.
                                voucher.IdPromocao = Convert.ToInt32(dr["code_promocao"]);
                                voucher.Voucher = dr["voucher"].ToString();
                                vouchers.Add(voucher);
                            }

                        }
                    }

                }


            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
            }
            return vouchers;
        }

        /// <summary>
        /// Adds up the surcharge of every item, so an empty item list gives 0.
        /// </summary>
        private decimal CalcularAcrescimos(IList<ItemCupom> cupons)
        {
            return cupons.Sum(x => x.Acrescimo);
        }

        /// <summary>
        /// Runs once per item during the Cupom map. It reads the parent receipt from the mapping
        /// options, because an ItemCupom alone doesn't carry the store, date, receipt number and
        /// register the discount query needs.
        /// </summary>
        public class DescontosResolver : IValueResolver<ItemCupom, CupomItemDto, List<CupomItemDto.Desconto>>
        {
            public List<CupomItemDto.Desconto> Resolve(ItemCupom source, CupomItemDto destination, List<CupomItemDto.Desconto> destMember, ResolutionContext context)
            {
                // The Items indexer throws if no "Cupom" key was passed. If the value isn't a
                // Cupom, the as-cast gives null and the next line throws a NullReferenceException.
                var cupom = context.Options.Items["Cupom"] as Cupom;
                return BuscarDescontos(cupom.Loja, cupom.DataHora, cupom.Rv, cupom.Caixa);
            }
        }
    }
}
