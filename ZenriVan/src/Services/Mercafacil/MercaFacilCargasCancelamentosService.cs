/*
 * Sends coupon cancellations to MERCAFACIL one at a time. Exportar loads the branch's pending
 * batch, and EnviarLoteCancelamento posts each item. Each success is recorded in a date-based
 * 'enviados' queue and removed from the pending table. Each failure is written back to the pending
 * table, with the request and response text when the HTTP call itself failed. A retroactive path
 * rebuilds the pending structure, sends every cancellation in a date range and then moves the
 * cancellation control date forward.
 */
using ZenriVan.Interfaces.Mercafacil;
using ZenriVan.Models.Mercafacil;
using ZenriVan.DatabaseLoggers;
using ZenriVan.Exceptions;
using ZenriVan.Repositories;
using ZenriVan.Enums;
using ZenriVan.Repositories.Mercafacil;
using RenveLio.Logging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace ZenriVan.Services.Mercafacil
{
    public class MercaFacilCargasCancelamentosService : BaseMercaFacilService, ICancelamentosExporter
    {
        private readonly int _filial;
        private readonly MercafacilCargasRepository _repository;

        public MercaFacilCargasCancelamentosService(int filial) : base(filial)
        {
            _filial = filial;
            _repository = new MercafacilCargasRepository();
        }

        public async Task Exportar(MelroNiaMonitorRealTimeLogger realTimeLogger)
        {
            await ExportarCuponsCanceladosPendentes();
        }

        private async Task ExportarCancelamentosRetroativo(DateTime dataInicial, DateTime dataFim)
        {

            // The pending structure must exist before sending, because failed items are inserted
            // into it.
            _repository.GerarEstruturaCancelamentosPendentes();
            await ExportarCuponsCanceladosPeriodo(dataInicial, dataFim, true);

        }

        private async Task ExportarCuponsCanceladosPendentes()
        {
            var lote = Cancelamento.CarregarLotePendentes(_filial);

            // An empty batch makes no request.
            if (lote.Count > 0)
            {
                await EnviarLoteCancelamento(lote);
            }
        }

        private async Task EnviarLoteCancelamento(List<Cancelamento> lote)
        {
            foreach (var cancelamento in lote)
            {
                // The queue repository is built per item from its DataHora, so cancellations from
                // different dates can land in different 'enviados' queues.
                var filaRepository = new FilaDinamicaRepository<Cancelamento>(cancelamento.DataHora);
                var filaDinamica = filaRepository.CriarFila(TipoFila.enviados, TipoIntegracao.MERCAFACIL, "cancelamentos");

                try
                {
                    var okResponse = await PostCancelamento(cancelamento);

                    // A response that parsed but reports Success false becomes an exception, so it
                    // takes the same pending-table path as HTTP failures.
                    if (okResponse == null || !okResponse.Success)
                    {
                        throw new ArgumentException("Cancelamento não foi processado corretamente pela mercafacil");
                    }

                    // The item is recorded as sent before it is removed from the pending table.
                    filaRepository.InserirItemFila(filaDinamica, cancelamento, "", okResponse.StatusCode.ToString());
                    _repository.RemoverCanceladoFilaPendentes(cancelamento.Coupon, _filial);
                }
                catch (Exception ex)
                {
                    // HttpPostException carries the request and response bodies, which are stored
                    // with the item. Other errors, such as a 401 CredenciaisInvalidasException or
                    // a timeout, queue the item without them. The exception is swallowed and the
                    // loop continues.
                    if (ex is HttpPostException httpEx)
                    {
                        _repository.InserirCanceladoFilaPendentesComErro(cancelamento, _filial, httpEx.GenericResponse.RequestBody, httpEx.GenericResponse.JsonResponse);
                    }
                    else
                    {
                        _repository.InserirCanceladoFilaPendentes(cancelamento, this._filial);
                    }

                    Logger<ZenriVanDatabaseLogger>.LogError(ex, "Erro ao enviar cancelamento para mercafácil, cupons enviados para a fila de pendentes 'mercafacil_cancelamentos_pendentes'");
                }
            }
        }

        private async Task ExportarCuponsCanceladosPeriodo(DateTime dataInicio, DateTime dataFim, bool atualizaControle = false)
        {
            var lote = Cancelamento.CarregarLote(_filial, dataInicio, dataFim);
            // Max throws InvalidOperationException on an empty batch, so the range must contain at
            // least one cancellation. The latest date is taken before sending, so it does not
            // depend on which items succeed.
            var ultimaDataCupom = lote.Max(x => x.DataHora);
            await EnviarLoteCancelamento(lote);

            if (atualizaControle)
            {
                // The control date advances even when some items failed, because those items
                // remain in the pending table.
                _repository.AtualizarControleCancelamentos(_filial, ultimaDataCupom, false);
            }
        }

        private async Task<OKResponse> PostCancelamento(Cancelamento cancelamento)
        {
            // An empty caixa is sent as the pdv-code header.
            return await base.ExecutePost<OKResponse>(cancelamento, "api/v2/coupons-cancellation", "");
        }
    }
}
