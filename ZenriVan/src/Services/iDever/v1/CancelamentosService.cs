/*
 * Exports cancelled coupons that are still pending to iDever and tracks each one through queues.
 * ExportarCuponsCanceleadosPendentes reads the last export date from the control table and loads
 * the pending cancellations; it sends nothing if no date is recorded. EnviarLoteCancelamento
 * handles one coupon at a time. It skips coupons already in the per-date "sent" queue, exports the
 * rest and moves them from pending to sent. On failure it puts the coupon back in the pending
 * queue and logs the error. The public method returns true in every case that does not throw.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using ZenriVan.Enums;
using ZenriVan.Exceptions;
using ZenriVan.Interfaces;
using ZenriVan.Interfaces.iDever;
using ZenriVan.Models;
using ZenriVan.Repositories;
using ZenriVan.Repositories.iDever;
using RenveLio.Logging;

namespace ZenriVan.Services.iDever.v1
{
    public class CancelamentosService : BaseiDeverService, ICancelamentoService
    {
        private readonly IExportacaoCupomIdeverService _cuponsService;
        
        private readonly ICancelamentosRepository _repository;
        private readonly ICuponsCanceladosService _cuponsCanceladosService;
        private readonly IControleRepository _controleRepository;
        private readonly IFilaRepository<FilaCancelamento> _filaRepository;
        private readonly IGalnoNor _logger;

        public CancelamentosService(IExportacaoCupomIdeverService cuponsService, ICancelamentosRepository cancelamentosRepository, ICuponsCanceladosService cuponsCanceladosService,
            IControleRepository controleRepository, IFilaRepository<FilaCancelamento> filaRepository, IIntegracaoRepository integracaoRepository, IGalnoNor logger)
            : base(integracaoRepository)
        {
            this._cuponsService = cuponsService;
            this._repository = cancelamentosRepository;
            this._cuponsCanceladosService = cuponsCanceladosService;
            this._controleRepository = controleRepository;
            this._filaRepository = filaRepository;
            this._logger = logger;
        }

        public async Task<bool> ExportarCuponsCanceleadosPendentes(int filial)
        {
            this._cuponsCanceladosService.CarregarEstrutura<IntegracaoTokenClientIdCredentials>();
            // The queue name returned here tells the repository which pending queue to read;
            // EnviarLoteCancelamento makes the same call to get the queue it removes from and
            // reinserts into.
            string filaPendentesCancelamentos = this._filaRepository.CriarFila(TipoFila.pendentes, TipoIntegracao.IDEVER, "cancelamentos");
            DateTime? ultimaExportacao = this._controleRepository.BuscarDataUlitimaExportacaoControle("idever_controle_cuponsdiario", filial);
            // With no recorded export date nothing is loaded or sent, and the method still returns
            // true.
            if (ultimaExportacao != null)
            {
                // Carrrega os lotes como enumerável para não carregar os lotes de uma vez só.
                var agruparCancelamentos =  this._repository.CarregarLoteCancelamentosPendentes(filial, ultimaExportacao.Value, filaPendentesCancelamentos);
                if (agruparCancelamentos == null || agruparCancelamentos.Count() == 0) return true;
                await EnviarLoteCancelamento(agruparCancelamentos, filial);
            }
                
            return true;
        }

        private async Task EnviarLoteCancelamento(IEnumerable<Cupom> lote, int filial)
        {        
            string fila = this._filaRepository.CriarFila(TipoFila.pendentes, TipoIntegracao.IDEVER, "cancelamentos");            
            foreach (var cancelamento in lote)
            {            
                // Each coupon is marked as cancelled before its key is built and before it is
                // exported.
                cancelamento.TipoVenda = TipoVenda.Cancelado;
                // The key combines loja, the date part of DataHora, caixa and Rv parsed as an int.
                // This runs outside the try, so a non-numeric Rv throws FormatException, which
                // stops the whole batch and propagates to the caller.
                string key = CupomUnicoService.Construir(cancelamento.Loja, cancelamento.DataHora.Date, cancelamento.Caixa, int.Parse(cancelamento.Rv));
                FilaCancelamento filaCanceladoItem = new FilaCancelamento(key, filial, cancelamento.DataHora);
                try
                {
                    // The sent queue is built from each coupon's own DataHora, so coupons from
                    // different days are checked against different queues.
                    var filaDinamicaRepo = new FilaDinamicaRepository<BaseCupom>(cancelamento.DataHora);                    
                    string filaCuponsEnviados = filaDinamicaRepo.CriarFila(TipoFila.enviados, TipoIntegracao.IDEVER, "cancelamentos");
                    // A coupon that is already in the sent queue is not exported again; it is only
                    // removed from pending.
                    if (!filaDinamicaRepo.ContemItem(filaCuponsEnviados, cancelamento))
                    {
                        var responseMessage = (await this._cuponsService.ExportarCupomCancelamentoManual(cancelamento, TipoExportacaoDados.ASSINCRONO)).Item1;

                        // A null response or null status code counts as a failure. Otherwise the
                        // code is wrapped in an HttpResponseMessage to use IsSuccessStatusCode, so
                        // 204 passes and 409 throws.
                        if (responseMessage?.StatusCode == null || !new HttpResponseMessage((System.Net.HttpStatusCode)responseMessage.StatusCode).IsSuccessStatusCode)
                        {
                            throw new ArgumentException($"Cancelamento não foi processado corretamente pelo idever. Status Code = {responseMessage?.StatusCode}");
                        }

                        // The coupon is recorded as sent before it is removed from pending. If the
                        // removal then fails, the catch puts it back in pending, and the next run
                        // finds it in the sent queue and only removes it.
                        filaDinamicaRepo.InserirItemFila(filaCuponsEnviados, cancelamento);
                        this._filaRepository.RemoverItemFila(fila, filaCanceladoItem);
                    }
                    else
                    {
                        this._filaRepository.RemoverItemFila(fila, filaCanceladoItem);
                    }
                }
                catch(Exception e)
                {
                    if (e is HttpPostException httpPostException)
                    {
                        // For an HttpPostException, the request body and JSON response are saved
                        // with the pending item for later inspection.
                        this._filaRepository.InserirItemFila(fila, filaCanceladoItem, httpPostException.GenericResponse.RequestBody, httpPostException.GenericResponse.JsonResponse);
                    }
                    else
                    {
                        this._filaRepository.InserirItemFila(fila, filaCanceladoItem);
                    }
                    // The exception is logged and not rethrown, so the loop continues with the
                    // next coupon.
                    this._logger.LogError(e,$"Erro ao enviar cancelamento para o idever, cupons enviados para a fila de pendentes {fila}");
                }
            }
        }
    }
}
