/*
 * Sends sale coupons to the iDever API and tracks each one in two queues. A shared pending queue
 * keeps coupons whose send failed, together with the error text. A sent queue, created through a
 * repository built from the coupon's DataHora, stores the HTTP status code. Public entry points
 * create both queues and go through ExportarCupomManual, which maps the coupon with AutoMapper and
 * picks a route by export type: ASSINCRONO posts a one-item list to "cupons", and the other type
 * posts one coupon to "compra". Batch methods send coupons one at a time, and the cancellation
 * export posts without touching any queue.
 */
using AutoMapper;
using ZenriVan.Enums;
using ZenriVan.Exceptions;
using ZenriVan.Extensions;
using ZenriVan.Interfaces;
using ZenriVan.Interfaces.iDever;
using ZenriVan.Models;
using ZenriVan.Models.iDever.Requests;
using ZenriVan.Models.iDever.Responses;
using ZenriVan.Repositories;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using EvneNex;
using EvneNex.Extensions;

namespace ZenriVan.Services.iDever.v1.Cargas
{
    public class CuponsService : BaseiDeverService, IExportacaoCupomIdeverService
    {
        /// <summary>
        /// Used only by MapearCupom.
        /// </summary>
        private readonly IMapper _mapper;
        /// <summary>
        /// Pending-queue repository, injected and shared by every call. The sent queue instead uses
        /// a FilaDinamicaRepository created per coupon from its DataHora.
        /// </summary>
        private readonly IFilaRepository<BaseCupom> _filaCupomRepository;
        private readonly ICuponsCanceladosService _cuponsCanceladosService;
        /// <summary>
        /// Kept alongside the base so each send can load the iDever credentials for the coupon's
        /// branch.
        /// </summary>
        private readonly IIntegracaoRepository _integracaoRepository;

        public CuponsService(IMapper mapper, IIntegracaoRepository integracaoRepository, IFilaRepository<BaseCupom> filaCupomRepository) : base(integracaoRepository)
        {
            _mapper = mapper;
            _filaCupomRepository = filaCupomRepository;
            _integracaoRepository = integracaoRepository;
        }

        /// <summary>
        /// Forces a resend. validaItemEnviado is false, so the coupon is posted even if the sent
        /// queue already holds it. The finally block then either inserts a sent entry or overwrites
        /// the existing one with the latest status. If the export throws, the local statusCode is
        /// still 0, so the entry is written with "0" and the exception then propagates.
        /// </summary>
        public async Task<EnvioCupomResponse> ProcessarExportacaoManualCupomPendente(Cupom cupom, TipoExportacaoDados tipoExportacaoDados)
        {
            string filaPendentes = _filaCupomRepository.CriarFila(TipoFila.pendentes, TipoIntegracao.IDEVER, "cupons");
            FilaDinamicaRepository<BaseCupom> _filaDinamicaRepository = new FilaDinamicaRepository<BaseCupom>(cupom.DataHora);
            string filaEnviados = _filaDinamicaRepository.CriarFila(TipoFila.enviados, TipoIntegracao.IDEVER, "cupons");
            int statusCode = 0;

            try
            {
                var response = await ExportarCupomManual(cupom, tipoExportacaoDados, filaPendentes, filaEnviados, _filaDinamicaRepository, false);
                statusCode = response.Item2;

                return response.Item1;
            }
            finally
            {

                if (!_filaDinamicaRepository.ContemItem(filaEnviados, cupom))
                {
                    _filaDinamicaRepository.InserirItemFila(filaEnviados, cupom, null, statusCode.ToString());
                }
                else
                {
                    _filaDinamicaRepository.AtualizarItemFila(filaEnviados, cupom, null, statusCode.ToString());
                }
            }
        }

        /// <summary>
        /// Records the failed coupon in the pending queue with an empty second value and the full
        /// exception message. The repository's int result is returned, and the callers ignore it.
        /// </summary>
        private int EnviarErroFilaPendentes(Cupom cupom, Exception ex, ref int statusCode, string fila)
        {
             return _filaCupomRepository.InserirItemFila(fila, cupom, "", ex.MensagemCompleta());
        }

        /// <summary>
        /// The source coupon is stored in the mapping options' Items under "Cupom", so the mapping
        /// configuration can read the whole source object while building CupomDto.
        /// </summary>
        private CupomDto MapearCupom(Cupom cupom)
        {
            return _mapper.Map<CupomDto>(cupom, opt =>
            {    
                opt.Items["Cupom"] = cupom;
            });
        }

        /// <summary>
        /// The back-office route takes a list, which here always holds exactly one coupon, marked
        /// with origin "PDV".
        /// </summary>
        private async Task<EnvioCupomRetaguardaResponse> ProcessarExportacaoCupomRetaguarda(CupomDto cupom)
        {
            CupomRetaguardaDto cupomRetaguardaDto = new CupomRetaguardaDto()
            {
                Origem = "PDV",
                ListaCupons = new List<CupomDto>() { cupom }
            };

            return await ExportarCupomRetaguarda(cupomRetaguardaDto);
        }

        /// <summary>
        /// The PDV route wraps a single coupon, also with origin "PDV".
        /// </summary>
        private async Task<EnvioCupomResponse> ProcessarExportacaoCupomPdv(CupomDto cupom)
        {
            CupomPdvDto cupomPdvDto = new CupomPdvDto()
            {
                Origem = "PDV",
                Cupom = cupom
            };

            return await ExportarCupomPdv(cupomPdvDto);
        }

        private async Task<EnvioCupomRetaguardaResponse> ExportarCupomRetaguarda(CupomRetaguardaDto cupom)
        {
            // The branch comes from the first coupon in the list, which is the only one as built
            // above; ListaCupons[0] would throw on an empty list.
            var filial = cupom.ListaCupons[0].IdentEmpresa;
            // Credentials are loaded on every send for that branch with the string "1".
            // PrepararEndpointTokens then builds the endpoint from "cupons" and those credentials.
            var integracao = _integracaoRepository.CarregarIntegracao<IntegracaoTokenClientIdCredentials>(TipoIntegracao.IDEVER, filial, "1");

            return await ExecutePost<EnvioCupomRetaguardaResponse>(cupom, PrepararEndpointTokens("cupons", integracao), filial);
        }
        private async Task<EnvioCupomResponse> ExportarCupomPdv(CupomPdvDto cupom)
        {
            var filial = cupom.Cupom.IdentEmpresa;
            var integracao = _integracaoRepository.CarregarIntegracao<IntegracaoTokenClientIdCredentials>(TipoIntegracao.IDEVER, filial, "1");

            return await ExecutePost<EnvioCupomResponse>(cupom, PrepararEndpointTokens("compra", integracao), filial);
        }

        /// <summary>
        /// Public entry that checks the sent queue first, through the overload's default: a coupon
        /// already recorded as sent is not posted again.
        /// </summary>
        public async Task<EnvioCupomResponse> ProcessarExportacaoManualCupom(Cupom cupom, TipoExportacaoDados tipoExportacaoDados)
        {
            return await InternalProcessarExportacaoManualCupom(cupom, tipoExportacaoDados);
        }

        private async Task<EnvioCupomResponse> InternalProcessarExportacaoManualCupom(Cupom cupom, TipoExportacaoDados tipoExportacaoDados)
        {
            string filaPendentes = _filaCupomRepository.CriarFila(TipoFila.pendentes, TipoIntegracao.IDEVER, "cupons");

            FilaDinamicaRepository<BaseCupom> _filaDinamicaRepository = new FilaDinamicaRepository<BaseCupom>(cupom.DataHora);
            string filaEnviados = _filaDinamicaRepository.CriarFila(TipoFila.enviados, TipoIntegracao.IDEVER, "cupons");

            return await InternalProcessarExportacaoManualCupom(cupom, tipoExportacaoDados, filaPendentes, _filaDinamicaRepository, filaEnviados); ;
        }

        /// <summary>
        /// Unlike ProcessarExportacaoManualCupomPendente, this finally block only inserts, so an
        /// existing sent entry keeps its earlier status. It runs after success and failure alike. A
        /// coupon whose send threw is therefore still put in the sent queue, with status "0".
        /// </summary>
        private async Task<EnvioCupomResponse> InternalProcessarExportacaoManualCupom(Cupom cupom, TipoExportacaoDados tipoExportacaoDados, string filaPendentes, FilaDinamicaRepository<BaseCupom> _filaDinamicaRepository, string filaEnviados, bool validaJaExportado = true)
        {
            int statusCode = 0;
            try
            {
                var response = await ExportarCupomManual(cupom, tipoExportacaoDados, filaPendentes, filaEnviados, _filaDinamicaRepository, validaJaExportado);
                statusCode = response.Item2;

                return response.Item1;
            }
            finally
            {
                if (!_filaDinamicaRepository.ContemItem(filaEnviados, cupom))
                {
                    _filaDinamicaRepository.InserirItemFila(filaEnviados, cupom, null, statusCode.ToString());
                }
            }
        }

        /// <summary>
        /// Returns the response together with its status code. When validaItemEnviado is true and
        /// the sent queue already holds the coupon, nothing is posted and the result is (null, 0),
        /// yet the coupon is still removed from the pending queue.
        /// </summary>
        private async Task<(EnvioCupomResponse, int)> ExportarCupomManual(Cupom cupom, TipoExportacaoDados tipoExportacaoDados, string filaPendentes, string filaEnviados, FilaDinamicaRepository<BaseCupom> _filaDinamicaRepository, bool validaItemEnviado = true)
        {
            EnvioCupomResponse response = null;
            int statusCode = 0;

            try
            {
                Util.CriarLog($"Enviando Cupom idever Tipo {tipoExportacaoDados} Cupom {cupom.Rv} caixa: {cupom.Caixa}");
                if (!validaItemEnviado || !_filaDinamicaRepository.ContemItem(filaEnviados, cupom))
                {
                    var cupomRequest = MapearCupom(cupom);
                    // The back-office answer is copied into an EnvioCupomResponse so that both
                    // routes return one type. Protocolo takes the first entry of Data, or null
                    // when Data is empty.
                    if (tipoExportacaoDados == TipoExportacaoDados.ASSINCRONO)
                    {
                        var responseRetaguarda = await ProcessarExportacaoCupomRetaguarda(cupomRequest);
                        response = new EnvioCupomResponse()
                        {
                            Data = new Data()
                            {
                                Protocolo = responseRetaguarda.Data.FirstOrDefault()
                            },
                            Description = responseRetaguarda.Description,
                            JsonResponse = responseRetaguarda.JsonResponse,
                            Message = responseRetaguarda.Message,
                            RequestBody = responseRetaguarda.RequestBody,
                            StatusCode = responseRetaguarda.StatusCode,
                            Url = responseRetaguarda.Url
                        };
                    }
                    else
                        response = await ProcessarExportacaoCupomPdv(cupomRequest);

                    Util.CriarLog($"Response envio Cupom idever: {response.JsonResponse} Cupom {cupom.Rv} caixa: {cupom.Caixa}");
                    statusCode = response.StatusCode;
                }

                // Reached after a post or a skip, so the coupon leaves the pending queue once it
                // is no longer pending. On failure control jumps to a catch instead, and the
                // coupon is added there with its error.
                if (_filaCupomRepository.ContemItem(filaPendentes, cupom))
                {
                    _filaCupomRepository.RemoverItemFila(filaPendentes, cupom);
                }

                return (response, statusCode);
            }
            catch (HttpPostException ex)
            {
                Util.CriarLog($"Erro POST envio Cupom idever: {ex.Message} | {ex.StackTrace}  Cupom {cupom.Rv} caixa: {cupom.Caixa}");
                // The status is taken from the failed HTTP response before the coupon goes to the
                // pending queue and the exception is rethrown.
                statusCode = Convert.ToInt32(ex.GenericResponse.StatusCode);
                // When no pending-queue name is given, the error is not recorded in any queue.
                if (filaPendentes != null)
                {
                    EnviarErroFilaPendentes(cupom, ex, ref statusCode, filaPendentes);
                }

                throw ex;
            }
            catch (Exception ex)
            {
                Util.CriarLog($"Erro envio Cupom idever: {ex.Message} | {ex.StackTrace}  Cupom {cupom.Rv} caixa: {cupom.Caixa}");
                // For a wrapped HTTP failure, the inner HttpPostException supplies the status and
                // is rethrown in place of the wrapper. Callers therefore see the same exception
                // type as in the catch above.
                if (ex.InnerException is HttpPostException innerEx) statusCode = Convert.ToInt32(innerEx.GenericResponse.StatusCode);
                if (filaPendentes != null)
                {
                    EnviarErroFilaPendentes(cupom, ex, ref statusCode, filaPendentes);
                }
                if (ex.InnerException is HttpPostException innerEx1)
                    throw innerEx1;
                throw ex;
            }
        }

        /// <summary>
        /// Uses the same mapping and routing as ExportarCupomManual, but with no queue checks or
        /// updates. The returned status code is the response's own.
        /// </summary>
        public async Task<(EnvioCupomResponse, int)> ExportarCupomCancelamentoManual(Cupom cupom, TipoExportacaoDados tipoExportacaoDados)
        {
            EnvioCupomResponse response = null;
            int statusCode = 0;
            try
            {
                var cupomRequest = MapearCupom(cupom);
                if (tipoExportacaoDados == TipoExportacaoDados.ASSINCRONO)
                {
                    var responseRetaguarda = await ProcessarExportacaoCupomRetaguarda(cupomRequest);
                    response = new EnvioCupomResponse()
                    {
                        Data = new Data()
                        {
                            Protocolo = responseRetaguarda.Data.FirstOrDefault()
                        },
                        Description = responseRetaguarda.Description,
                        JsonResponse = responseRetaguarda.JsonResponse,
                        Message = responseRetaguarda.Message,
                        RequestBody = responseRetaguarda.RequestBody,
                        StatusCode = responseRetaguarda.StatusCode,
                        Url = responseRetaguarda.Url
                    };
                }
                else
                {
                    response = await ProcessarExportacaoCupomPdv(cupomRequest);
                }

                statusCode = response.StatusCode;
                return (response, statusCode);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Creates the pending queue once, then sends each coupon in order through the checking
        /// path with ASSINCRONO, so coupons already in their sent queue are skipped. Nothing in the
        /// loop catches errors: the first coupon that throws stops the batch, and later coupons are
        /// not sent. The result is always null; per-coupon outcomes are kept only in the queues.
        /// </summary>
        public async Task<List<int>> ProcessarExportacaoManualLote(IEnumerable<Cupom> lote)
        {
            string filaPendentes = _filaCupomRepository.CriarFila(TipoFila.pendentes, TipoIntegracao.IDEVER, "cupons");

            foreach (var cupom in lote)
            {
                // A new repository per coupon, because the sent queue is built from each coupon's
                // own DataHora.
                FilaDinamicaRepository<BaseCupom> _filaDinamicaRepository = new FilaDinamicaRepository<BaseCupom>(cupom.DataHora);
                string filaEnviados = _filaDinamicaRepository.CriarFila(TipoFila.enviados, TipoIntegracao.IDEVER, "cupons");
                await InternalProcessarExportacaoManualCupom(cupom, TipoExportacaoDados.ASSINCRONO, filaPendentes, _filaDinamicaRepository, filaEnviados);
            }

            return null;
        }

        /// <summary>
        /// Runs the same loop as ProcessarExportacaoManualLote, but passes false for the sent-queue
        /// check. Every coupon in the batch is therefore posted again, even if it was already sent.
        /// </summary>
        public async Task<List<int>> ProcessarExportacaoManualPendetesLote(IEnumerable<Cupom> lote)
        {
            string filaPendentes = _filaCupomRepository.CriarFila(TipoFila.pendentes, TipoIntegracao.IDEVER, "cupons");

            foreach (var cupom in lote)
            {
                FilaDinamicaRepository<BaseCupom> _filaDinamicaRepository = new FilaDinamicaRepository<BaseCupom>(cupom.DataHora);
                string filaEnviados = _filaDinamicaRepository.CriarFila(TipoFila.enviados, TipoIntegracao.IDEVER, "cupons");
                await InternalProcessarExportacaoManualCupom(cupom, TipoExportacaoDados.ASSINCRONO, filaPendentes, _filaDinamicaRepository, filaEnviados, false);
            }

            return null;
        }
    }
}
