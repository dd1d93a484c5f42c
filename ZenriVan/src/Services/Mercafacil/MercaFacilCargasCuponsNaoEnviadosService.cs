/*
 * Exports coupons not yet sent to MERCAFACIL since the branch's last recorded export date. Each
 * coupon is mapped to CupomDto and posted. Whatever the outcome, the coupon is recorded in a
 * date-based 'enviados' queue with its status code. On failure it is also added to the 'pendentes'
 * coupon queue, together with the request and response text or the error message. Nothing is sent
 * when there is no control date.
 */
using ZenriVan.DatabaseLoggers;
using ZenriVan.Exceptions;
using ZenriVan.Models;
using AutoMapper;
using System;
using ZenriVan.Enums;
using ZenriVan.Repositories;
using System.Threading.Tasks;
using ZenriVan.Repositories.Mercafacil;
using ZenriVan.Models.Mercafacil;
using ZenriVan.Interfaces;
using RenveLio.Logging;
using ZenriVan.Interfaces.Mercafacil;

namespace ZenriVan.Services.Mercafacil
{
    public class MercaFacilCargasCuponsNaoEnviadosService : BaseMercaFacilService, ICuponsPendentesExporter
    {
        private readonly int _filial;
        private readonly IMapper _mapper;
        private readonly IFilaRepository<BaseCupom> _filaRepository;
        private readonly ICupomRepository _cupomRepository;
        private readonly IControleRepository _controleRepository;

        public MercaFacilCargasCuponsNaoEnviadosService(int filial, IMapper mapper, ICupomRepository cupomRepository, IControleRepository controleRepository, IFilaRepository<BaseCupom> filaRepository) : base(filial)
        {
            this._filial = filial;
            this._mapper = mapper;
            this._cupomRepository = cupomRepository;
            this._controleRepository = controleRepository;
            this._filaRepository = filaRepository;
        }



        public async Task Exportar(MelroNiaMonitorRealTimeLogger realTimeLogger)
        {
            // The date comes from the 'mercafacil_controle_cupons' control for this branch. A null
            // result ends the run.
            var dataUltimaExportacao = this._controleRepository.BuscarDataUlitimaExportacaoControle("mercafacil_controle_cupons", _filial);

            if (!dataUltimaExportacao.HasValue)
                return;

            var cupons = _cupomRepository.LoteCuponsNaoEnviados(this._filial, TipoIntegracao.MERCAFACIL, dataUltimaExportacao.Value, realTimeLogger);


            foreach (var item in cupons)
            {
                // The sent-queue repository is chosen per coupon from its DataHora.
                var filaDinamicaRepo = new FilaDinamicaRepository<BaseCupom>(item.DataHora);
                var filaEnviados = filaDinamicaRepo.CriarFila(TipoFila.enviados, TipoIntegracao.MERCAFACIL, "cupons");

                var cupom = _mapper.Map<CupomDto>(item);
                // The status stays 0 when no HTTP status was obtained, for example on a timeout or
                // a 401, since CredenciaisInvalidasException carries no status. That 0 is what
                // gets recorded.
                int statusCode = 0;
                try
                {
                    var okResponse = await PostCoupon(cupom);
                    statusCode = (int)okResponse.StatusCode;
                    if (okResponse == null || !okResponse.Success)
                    {
                        throw new ArgumentException($"Cupom não foi processado corretamente pela mercafacil | cupom: {cupom.Rv} caixa {cupom.Caixa} Loja {cupom.Loja}");
                    }
                }
                catch (Exception ex)
                {
                    // The pending queue is created only when a send fails.
                    var filaPendentes = _filaRepository.CriarFila(TipoFila.pendentes, TipoIntegracao.MERCAFACIL, "cupons");

                    if (ex is HttpPostException httpEx)
                    {
                        // The status is overwritten with the one from the failed response.
                        statusCode = (int)httpEx.GenericResponse.StatusCode;
                        _filaRepository.InserirItemFila(filaPendentes, item, httpEx.GenericResponse.RequestBody, httpEx.GenericResponse.JsonResponse);
                    }
                    else
                    {
                        _filaRepository.InserirItemFila(filaPendentes, item, "", ex.Message);
                    }
                    Logger<ZenriVanDatabaseLogger>.LogError(ex, $"Erro ao enviar cupom: {cupom.Rv} caixa {cupom.Caixa} Loja {cupom.Loja} para a mercafácil, cupom enviado para a fila de pendentes '{filaPendentes}'");
                }
                finally
                {
                    // The finally block records every attempted coupon in the sent queue, both
                    // successes and failures, together with its status. The pending queue is what
                    // marks a coupon for resending.
                    filaDinamicaRepo.InserirItemFila(filaEnviados, item, null, statusCode.ToString());
                }
            }
        }

        private async Task<OKResponse> PostCoupon(CupomDto cupom)
        {
            // The coupon's Caixa is sent as the pdv-code header.
            return await ExecutePost<OKResponse>(cupom, "api/v2/coupons", cupom.Caixa);
        }
    }
}
