/*
 * Retries coupons from the MERCAFACIL 'pendentes' queue for a branch. Each loaded coupon is resent
 * only while its attempt count is within the repository's limit. A success removes it from the
 * pending queue. A failure writes it back with the request and response or error text and
 * increments its attempts. Either way, the attempt's status code goes into the date-based
 * 'enviados' queue, updating the existing entry when the coupon is already there.
 */
using ZenriVan.DatabaseLoggers;
using ZenriVan.Exceptions;
using ZenriVan.Interfaces;
using ZenriVan.Interfaces.Mercafacil;
using ZenriVan.Models;
using AutoMapper;
using System;
using ZenriVan.Enums;
using ZenriVan.Repositories;
using System.Threading.Tasks;
using ZenriVan.Models.Mercafacil;
using RenveLio.Logging;

namespace ZenriVan.Services.Mercafacil
{
    public class MercaFacilCargasCuponsPendentesService : BaseMercaFacilService, ICuponsPendentesExporter
    {
        private readonly int _filial;        
        private readonly IMapper _mapper;
        private readonly IFilaRepository<BaseCupom> _filaRepository;

        private readonly ICupomRepository _cupomRepository;

        public MercaFacilCargasCuponsPendentesService(int filial, IMapper mapper, ICupomRepository cupomRepository) : base(filial)
        {
            this._filial = filial;            
            this._mapper = mapper;
            // Unlike the not-sent exporter, this class creates its queue repository here rather
            // than receiving it.
            this._filaRepository = new FilaRepository<BaseCupom>();
            this._cupomRepository = cupomRepository;
        }

        public async Task Exportar(MelroNiaMonitorRealTimeLogger realTimeLogger)
        {
            var fila = _filaRepository.CriarFila(TipoFila.pendentes, TipoIntegracao.MERCAFACIL, "cupons");

            var cupons = _cupomRepository.CarregarProximosPendentes(TipoIntegracao.MERCAFACIL, this._filial, fila, realTimeLogger, null);



            foreach (var item in cupons)
            {
                var filaDinamicaRepo = new FilaDinamicaRepository<BaseCupom>(item.DataHora);
                var filaEnviados = filaDinamicaRepo.CriarFila(TipoFila.enviados, TipoIntegracao.MERCAFACIL, "cupons");
                var cupom = _mapper.Map<CupomDto>(item);
                int statusCode = 0;

                // Rv and Caixa are parsed as integers to key the attempt counter, so a non-numeric
                // value throws FormatException outside the try and ends the loop. Because the test
                // is <=, with a limit of 3 a coupon with 3 recorded attempts is sent once more.
                // Coupons over the limit are skipped and stay queued.
                if (_filaRepository.QuantidadeTentativas(fila, int.Parse(cupom.Rv), int.Parse(cupom.Caixa), cupom.DataHora) <= _filaRepository.LimiteTentativasEnvio())
                {
                    try
                    {
                        var okResponse = await PostCoupon(cupom);
                        statusCode = (int)okResponse.StatusCode;
                        if (okResponse == null || !okResponse.Success)
                        {
                            throw new ArgumentException($"Cupom não foi processado corretamente pela mercafacil | cupom: {cupom.Rv} caixa {cupom.Caixa} Loja {cupom.Loja}");
                        }
                        // The coupon leaves the pending queue only after a successful response.
                        _filaRepository.RemoverItemFila(fila, item);
                    }
                    catch (Exception ex)
                    {
                        if(ex is HttpPostException httpEx)
                        {
                            // The failed coupon is written back to the same pending queue it was
                            // loaded from, along with the HTTP details.
                            _filaRepository.InserirItemFila(fila, item, httpEx.GenericResponse.RequestBody, httpEx.GenericResponse.JsonResponse);
                            statusCode = (int)httpEx.GenericResponse.StatusCode;
                        }
                        else
                        {
                            _filaRepository.InserirItemFila(fila, item, "", ex.Message);
                        }
                        // Attempts increase on every failure, including non-HTTP errors, so a
                        // coupon that keeps failing stops being sent once the limit is passed.
                        _filaRepository.AumentarTentativas(fila, int.Parse(cupom.Rv), int.Parse(cupom.Caixa), cupom.DataHora);


                        Logger<ZenriVanDatabaseLogger>.LogError(ex, $"Erro ao enviar cupom: {cupom.Rv} caixa {cupom.Caixa} Loja {cupom.Loja} para a mercafácil, cupom enviado para a fila de pendentes '{fila}'");
                    }
                    finally
                    {
                        // The coupon may already be in the sent queue, for example from the
                        // first-send exporter's finally block, so its entry is updated instead of
                        // inserted a second time.
                        if (filaDinamicaRepo.ContemItem(filaEnviados, item))
                        {
                            filaDinamicaRepo.AtualizarItemFila(filaEnviados, item, null, statusCode.ToString());
                        }
                        else
                        {
                            filaDinamicaRepo.InserirItemFila(filaEnviados, item, null, statusCode.ToString());
                        }
                    }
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
