/*
 * Sends a branch's pending coupon cancellations to CresceVendas and moves each one between queues.
 * ExportarCuponsCanceleadosPendentes reads the daily coupon control date and loads the pending
 * batch. It hands the batch to EnviarLoteCancelamento, which handles one cancellation at a time.
 * For each, it checks that the original coupon is in the date-keyed sent-coupons queue, posts the
 * cancellation, and on success moves it from the pending queue to a date-keyed sent-cancellations
 * queue. Failures go back to pending, with request and response bodies when the post raised
 * HttpPostException, except for two API error codes that remove the item instead.
 */
using ZenriVan.Enums;
using ZenriVan.Exceptions;
using ZenriVan.Interfaces;
using ZenriVan.Interfaces.CresceVendas;
using ZenriVan.Models;
using ZenriVan.Repositories;
using RenveLio.Logging;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations.Schema;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using EvneNex;

namespace ZenriVan.Services.CresceVendas.V2.Cargas
{
    public class CancelamentosService : BaseCresceVendasService, ICancelamentoService
    {
        private readonly ICancelamentosRepository _repository;
        private readonly ICuponsCanceladosService _cuponsCanceladosService;
        private readonly IControleRepository _controleRepository;
        private readonly IFilaRepository<FilaCancelamento> _filaRepository;
        private readonly IGalnoNor _logger;

        public CancelamentosService(ICancelamentosRepository cancelamentosRepository, ICuponsCanceladosService cuponsCanceladosService,
            IControleRepository controleRepository, IFilaRepository<FilaCancelamento> filaRepository, IIntegracaoRepository integracaoRepository,
            IGalnoNor logger) : base(integracaoRepository)
        {
            _repository = cancelamentosRepository;
            _cuponsCanceladosService = cuponsCanceladosService;
            _controleRepository = controleRepository;
            _filaRepository = filaRepository;
            _logger = logger;
        }

        /// <summary>
        /// Carrega os dados do cupom e seus respctivos cancelamentos para
        /// chama a rota de envio de cancelamentos da CresceVendas
        /// </summary>
        public async Task<bool> ExportarCuponsCanceleadosPendentes(int filial)
        {
            _cuponsCanceladosService.CarregarEstrutura<IntegracaoTokenClientIdCredentials>();

            var nomeFilaCancelamentoPendentes = _filaRepository.CriarFila(TipoFila.pendentes, TipoIntegracao.CRESCEVENDAS, "cancelamentos");
            // Uses the same control name as the automatic coupon export, so that export's progress
            // date bounds the batch. When the branch has no such date, nothing is loaded and the
            // method still returns true.
            var ultimaDataExportacao = _controleRepository.BuscarDataUlitimaExportacaoControle("crescevendas_controle_cuponsdiario", filial);

            if (ultimaDataExportacao != null)
            {
                var lote = _repository.CarregarLotePendentes(filial, ultimaDataExportacao.Value, nomeFilaCancelamentoPendentes);

                if (lote.Count() == 0)
                {
                    return true;
                }

                await EnviarLoteCancelamento(lote, filial);
            }
            // Returns true on every path that gets here, because per-item send failures are caught
            // inside EnviarLoteCancelamento and never reach the caller.
            return true;
        }

        private async Task EnviarLoteCancelamento(List<CupomCancelamento> lote, int filial)
        {
            var nomeFilaCancelamentoPendentes = _filaRepository.CriarFila(TipoFila.pendentes, TipoIntegracao.CRESCEVENDAS, "cancelamentos");

            foreach (var cancel in lote)
            {
                // Built with the method's filial, not a value read from the cancellation; this
                // object is the item used for every pending-queue insert and removal below.
                var filaCancelamento = new FilaCancelamento(cancel.Coupon, filial, cancel.DataHora);

                try
                {
                    var cancelamentoDinamico = new FilaCancelamentoDinamico(filaCancelamento.Coupon, filaCancelamento.Loja, filaCancelamento.DataHora);
                    // Queue repositories are created per item because they are keyed by the
                    // cancellation's DataHora, so each cancellation checks the sent-coupons queue
                    // for its own date.
                    var repository = new FilaDinamicaRepository<BaseCupomSimples>(filaCancelamento.DataHora);
                    var filaEnviadosCupons = repository.CriarFila(TipoFila.enviados, TipoIntegracao.CRESCEVENDAS, "cupons");

                    var cupomConvertido = ConverterCouponParaBaseCupom(filaCancelamento.Coupon);

                    // A cancellation whose coupon is not in the sent queue is skipped, and the
                    // pending queue is left untouched. If the coupon string does not match the
                    // expected pattern, the conversion returns null and this check is bypassed, so
                    // the cancellation is posted anyway.
                    if (cupomConvertido != null && !repository.ContemItem(filaEnviadosCupons, cupomConvertido))
                    {
                        _logger.LogWarning($"Cupom não foi enviado para crescevendas, cancelamento não" +
                            $"      pode ser processado {nomeFilaCancelamentoPendentes}");

                        continue;
                    }

                    var sucesso = await ExportarCancelamento(cancel, filial);

                    if (sucesso)
                    {
                        var repositoryCancelDinamico = new FilaDinamicaRepository<CupomCancelamentoDinamico>(cancel.DataHora);
                        var nomeFilaCancelamentoEnviados = repositoryCancelDinamico.CriarFila(TipoFila.enviados, TipoIntegracao.CRESCEVENDAS, "cancelamentos");

                        repositoryCancelDinamico.InserirItemFila(nomeFilaCancelamentoEnviados,
                            cancelamentoDinamico);

                        // The item is recorded in the sent queue first and only then removed from
                        // pending.
                        _filaRepository.RemoverItemFila(nomeFilaCancelamentoPendentes, filaCancelamento);
                    }
                    else
                    {
                        // Turns a non-OK status into an exception, so the catch below re-queues
                        // the item to pending without request or response bodies.
                        throw new ArgumentException("Cancelamento não foi processado corretamente pela crescevendas");
                    }

                }
                catch(Exception ex)
                {
                    if (ex is HttpPostException)
                    {
                        var httpPostEx = (HttpPostException)ex;

                        JsonResponse parsedResponse = null;
                        try
                        {
                            // A parse failure leaves parsedResponse null, and the null-conditional
                            // chain then yields a null code, which falls into the re-queue branch.
                            parsedResponse = JsonConvert.DeserializeObject<JsonResponse>(httpPostEx.GenericResponse.JsonResponse);
                        }
                        catch (Exception) { /*Se não parsar, basta passar null, trata depois */ }

                        var codigoErro = parsedResponse
                                            ?.response
                                            ?.errors
                                            ?.FirstOrDefault()
                                            ?.code;

                        // These two codes are treated as final: the item is dropped from pending
                        // instead of being kept for another attempt. Any other or missing code
                        // re-inserts it together with the request body and raw response.
                        if (codigoErro == 20103 || codigoErro == 21903)
                        {
                            if (_filaRepository.ContemItem(nomeFilaCancelamentoPendentes, filaCancelamento))
                                _filaRepository.RemoverItemFila(nomeFilaCancelamentoPendentes, filaCancelamento);
                        }
                        else
                        {
                            _filaRepository.InserirItemFila(nomeFilaCancelamentoPendentes, filaCancelamento,
                                httpPostEx.GenericResponse.RequestBody, httpPostEx.GenericResponse.JsonResponse);
                        }

                    }
                    else
                    {
                        _filaRepository.InserirItemFila(nomeFilaCancelamentoPendentes, filaCancelamento);
                    }

                    // Runs for every caught failure, including the two codes that drop the item.
                    _logger.LogError(ex, $"Erro ao enviar cancelamento para crescevendas, cupons enviados para a fila de pendentes {nomeFilaCancelamentoPendentes}");
                }
            }
        }
        private BaseCupomSimples ConverterCouponParaBaseCupom(string coupon)
        {
            var regex = new Regex(@"^(?<loja>LJ\d+)DT(?<data>\d{4}-\d{2}-\d{2})(?<caixa>CX\d+)RV(?<rv>\d+)$");
            var match = regex.Match(coupon);

            if (!match.Success)
            {
                return null;
            }

            var loja = match.Groups["loja"].Value; // "LJ362"
            var dataString = match.Groups["data"].Value; // "2025-05-22"
            var caixa = match.Groups["caixa"].Value; // "CX10"
            var rv = match.Groups["rv"].Value; // "0607"

            //LJ362DT2025-05-22CX10RV0607 
            var data = DateTime.Parse(dataString);

            // Strips the LJ and CX prefixes: LJ362DT2025-05-22CX10RV0607 gives Loja 362 as an int,
            // Caixa "10", and Rv "0607" with its leading zero kept.
            return new BaseCupomSimples
            {
                Loja = int.Parse(loja.Replace("LJ", "")),
                Caixa = caixa.Replace("CX", ""),
                Rv = rv,
            };
        }
        private async Task<bool> ExportarCancelamento(CupomCancelamento cancel, int filial)
        {
            // True only when ExecutePost reports 200 OK for the cancel route; the cancellation
            // object is passed to it as is.
            return await ExecutePost(cancel, "admin/api/v2/shops/cancel", filial) == HttpStatusCode.OK;
        }

        /// <summary>
        /// The item looked up in the dated sent-coupons queue: store, Rv and Caixa, each with its
        /// column mapping.
        /// </summary>
        public class BaseCupomSimples
        {
            [Column("loja")]
            public int Loja { get; set; }

            [Column("cupom", TypeName = "VARCHAR(10)")]
            [ForceIntAttribute]
            public string Rv { get; set; }

            [Column("caixa", TypeName = "VARCHAR(3)")]
            public virtual string Caixa { get; set; }
        }

        /// <summary>
        /// Inner object of the error body; only its errors list is read.
        /// </summary>
        private class ErrorResponse
        {
            public int code { get; set; }
            public List<Error> errors { get; set; }
        }
        /// <summary>
        /// Mirrors an error body shaped as { response: { code, errors: [ { message, code } ] } };
        /// only the first error's code is used.
        /// </summary>
        private class JsonResponse
        {
            public ErrorResponse response { get; set; }
        }
        private class Error
        {
            public string message { get; set; }
            public int code { get; set; }
        }
    }
}
