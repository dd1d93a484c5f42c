/*
 * Exports a branch's sale coupons to the Mercafacil API and keeps the coupon export control tables
 * current. Exportar chooses a path from the stored last export date. With a date, it walks from
 * that date to now in windows of up to one day. Without one, it first works through retroactive
 * control rows that cover the last six months. Both paths go through ExportarCuponsPeriodo, which
 * loads the coupons, sends them in parts and writes the control rows. Each send first drops
 * coupons already recorded as sent and then posts the mapped DTOs; on failure it puts the batch in
 * a pending queue and rethrows, and the caller records the status code.
 */
using AutoMapper;
using ZenriVan.DatabaseLoggers;
using ZenriVan.Enums;
using ZenriVan.Enums.Mercafacil;
using ZenriVan.Exceptions;
using ZenriVan.Interfaces;
using ZenriVan.Interfaces.Mercafacil;
using ZenriVan.Models;
using ZenriVan.Models.Mercafacil;
using ZenriVan.Repositories;
using ZenriVan.Repositories.Mercafacil;
using RenveLio.Logging;
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using EvneNex.Extensions;

namespace ZenriVan.Services.Mercafacil
{
    public class MercaFacilCargasCuponsService : BaseMercaFacilService, ICuponsExporter
    {
        private readonly int _filial;
        private readonly MercafacilCargasRepository _repository;
        private readonly ManipuladorDeObjetosService _objetosService;
        private readonly ICupomRepository _cupomRepository;
        private readonly IMapper _mapper;
        /// <summary>
        /// Queue repository used to create the pending queue that receives coupons whose send
        /// failed.
        /// </summary>
        private readonly IFilaRepository<BaseCupom> _filaCupomRepository;

        public MercaFacilCargasCuponsService(int filial, IMapper mapper, ICupomRepository cupomRepository) : base(filial)
        {
            _filial = filial;
            _repository = new MercafacilCargasRepository();
            _objetosService = new ManipuladorDeObjetosService();
            _mapper = mapper;
            _cupomRepository = cupomRepository;
            _filaCupomRepository = new FilaRepository<BaseCupom>();
        }

        public async Task Exportar(MelroNiaMonitorRealTimeLogger realTimeLogger)
        {
            // A null date means no normal coupon export is recorded for this branch, so the
            // retroactive first-run path below is taken instead of the incremental one.
            var dataUltimaExportacao = _repository.BuscarDataUltimaExportacao(TipoExportacao.Cupons, _filial);

            if (dataUltimaExportacao != null)
            {
                await ExportarCupons((DateTime) dataUltimaExportacao);
            }
            else
            {
                _repository.GerarEstruturaCancelamentosPendentes();

                DateTime dataIntegracao = DateTime.Now;
                // The retroactive window reaches six months back from the moment this run started;
                // dataIntegracao is also the fallback control date used further down.
                var dataInicio = dataIntegracao.AddMonths(-6);

                var controle = _repository.BuscarControleCuponsRetroativo(_filial);
                // No control rows exist yet, so they are created for the six-month window with
                // status 2, the same value the catch below writes for a failed row, and then read
                // back so the loop works on the stored rows.
                if (controle == null)
                {
                    _repository.InserirDadosControleCuponsRetroativo(
                        _filial, dataInicio, dataIntegracao, 2);
                    controle = _repository.BuscarControleCuponsRetroativo(_filial);
                }

                DateTime? ultimaDataExportada = null;
                // Only rows still marked Exportado == 0 are processed, so rows exported on an
                // earlier run are not sent again.
                foreach (var registro in controle.Where(r => r.Exportado == 0))
                {
                    var tipo = TipoControleCupons.Retroativo;
                    // Only the last unexported row is sent as Ambos, so besides marking its own
                    // retroactive row it also moves the normal control date when its coupons are
                    // sent.
                    bool isUltimoRegistro = registro == controle.Last(x => x.Exportado == 0);
                    if (isUltimoRegistro)
                        tipo = TipoControleCupons.Ambos;
                    try
                    {
                        var periodoExportado = await ExportarCuponsRetroativo(registro.DataInicio, registro.DataFim, tipo);
                        // A null result means the row's period had no coupons; on the last row the
                        // normal control date must then be set here, because ExportarCuponsPeriodo
                        // writes it only when coupons were sent.
                        if (periodoExportado == null)
                        {
                            if (isUltimoRegistro)
                            {
                                if (ultimaDataExportada == null)
                                {
                                    // Every row was still unexported, so nothing was sent and the
                                    // run's start time becomes the control date; otherwise the
                                    // latest coupon date in the six-month window is looked up,
                                    // falling back to the start time when none is found.
                                    if (controle.Count == controle.Count(x => x.Exportado == 0))
                                    {
                                        _repository.AtualizarControleCupons(_filial, dataIntegracao, false, "", "");
                                    }
                                    else
                                    {
                                        DateTime? ultimaData = CupomDto.BuscarUltimaDataPeriodo(_filial, dataInicio, 
                                            dataIntegracao, true);
                                        if (ultimaData != null)
                                        {
                                            _repository.AtualizarControleCupons(_filial, 
                                                (DateTime) ultimaData, false, "", "");
                                        }
                                        else
                                        {
                                            _repository.AtualizarControleCupons(_filial, dataIntegracao, 
                                                false, "", "");
                                        }
                                    }
                                }
                                else
                                {
                                    // An earlier row in this run sent coupons, so the latest
                                    // coupon date that row returned becomes the control date.
                                    _repository.AtualizarControleCupons(_filial,
                                        (DateTime) ultimaDataExportada, false, "", "");
                                }
                            }
                        }
                        else
                        {
                            ultimaDataExportada = periodoExportado;
                        }
                    }
                    catch (Exception ex)
                    {
                        // A row whose export throws is written back with status 2 and the full
                        // exception message, and the loop moves on to the next row.
                        _repository.AtualizarControleCuponsRetroativo(
                            _filial, registro.DataInicio, registro.DataFim, 2, "",
                            ex.MensagemCompleta());
                    }
                }

                // When the in-memory list holds no unexported rows, the normal control date is set
                // to the latest DataFim among all rows.
                if (controle?.Where(x => x.Exportado == 0)?.Count() == 0)
                {
                    _repository.AtualizarControleCupons(_filial, controle.Max(x => x.DataFim), false, "", "");
                }
            }
        }

        private async Task ExportarCupons(DateTime dataUltimaExportacao)
        {
            // Example: last export 10:00:00 on day 1 and now 09:00 on day 3 gives windows 10:00:01
            // day 1 to 10:00:01 day 2, then 10:00:02 day 2 to 09:00 day 3 (clipped); the next
            // start, 09:00:01, passes the limit and ends the loop. Each window starts one second
            // after the previous end, so consecutive windows do not share an endpoint.
            var dataInicio = dataUltimaExportacao.AddSeconds(1);
            var dataLimite = DateTime.Now;
            while (dataInicio <= dataLimite)
            {
                if (dataInicio > dataLimite) dataInicio = dataLimite;
                // The limit is captured once, so coupons arriving during the run are left for a
                // later call.
                DateTime dataFim = dataInicio.AddDays(1);

                if (dataFim > dataLimite) dataFim = dataLimite;

                await ExportarCuponsPeriodo(dataInicio, dataFim, true);

                dataInicio = dataFim.AddSeconds(1);
                // Pauses five seconds between windows, blocking the current thread.
                Thread.Sleep(5000);
            }
        }

        private async Task<DateTime?> ExportarCuponsRetroativo(
            DateTime dataInicial, DateTime dataFim, TipoControleCupons tipoControle)
        {
            // Normal would leave the retroactive row untouched, so it is refused here.
            if (tipoControle == TipoControleCupons.Normal)
                throw new ArgumentException("TipoControle não pode ser normal para exportação retroativa de vendas");
            
            return await ExportarCuponsPeriodo(dataInicial, dataFim, atualizaControle: true, retroativo: true, tipoControle: tipoControle);
        }

        private async Task<DateTime?> ExportarCuponsPeriodo(
            DateTime dataInicio, DateTime dataFim, bool atualizaControle = false, 
            TipoControleCupons tipoControle = TipoControleCupons.Normal, bool retroativo = false)
        {
            IEnumerable<Cupom> cupons = _cupomRepository.CarregarLote(TipoIntegracao.MERCAFACIL, _filial, 
                dataInicio, dataFim, false);

            if (cupons != null && cupons.Any())
            {
                int qtCupons = cupons.Count();
                // The latest coupon time over the whole period, not per part; it is the date
                // written to the normal control after every part and the value returned.
                DateTime ultimaDataCupom = cupons.Max(x => x.DataHora);

                // The loaded coupons are handed to RepartirLista with 12500, and each returned
                // list is sent as its own request.
                List<List<Cupom>> listaDeListasCupom = _objetosService.RepartirLista(cupons, 12500);

                foreach (List<Cupom> lista in listaDeListasCupom)
                {
                    // Stays 0 when a failure carries no HTTP response, and that 0 is what gets
                    // recorded for the part.
                    int statusCode = 0;
                    try
                    {
                        OKResponse response = await EnviarLoteCupom(lista);
                        statusCode = (int) response.StatusCode;

                        // Control rows are written right after each successful part, so with
                        // several parts the same updates repeat once per part.
                        if (atualizaControle)
                        {
                            if (tipoControle == TipoControleCupons.Normal || tipoControle == TipoControleCupons.Ambos)
                            {
                                _repository.AtualizarControleCupons(_filial, ultimaDataCupom, false, "", "");
                            }

                            if (tipoControle == TipoControleCupons.Retroativo 
                                || tipoControle == TipoControleCupons.Ambos)
                            {
                                _repository.AtualizarControleCuponsRetroativo(
                                    _filial, dataInicio, dataFim, 1, "", "");
                            }
                        }

                    }
                    catch (Exception ex)
                    {
                        if (ex is HttpPostException dex)
                            statusCode = (int) dex.GenericResponse.StatusCode;

                        // On failure the normal control is written with the error flag and, for
                        // HTTP failures, the request and response bodies; the retroactive row
                        // still gets status 1, just as on success.
                        if (atualizaControle)
                        {
                            // Control writes are tried up to three times, one second apart, when
                            // the database throws; the third DbException is rethrown, which ends
                            // this method and skips the remaining parts.
                            for (int i = 0; i < 3; i++)
                            {
                                try
                                {
                                    if (tipoControle == TipoControleCupons.Normal 
                                        || tipoControle == TipoControleCupons.Ambos)
                                    {
                                        if (ex is HttpPostException postEx)
                                        {
                                            _repository.AtualizarControleCupons(
                                                _filial, ultimaDataCupom, true, postEx.GenericResponse.RequestBody, 
                                                postEx.GenericResponse.JsonResponse);
                                        }
                                        else
                                        {
                                            _repository.AtualizarControleCupons(_filial, ultimaDataCupom, true, "", "");
                                        }
                                    }

                                    if (tipoControle == TipoControleCupons.Retroativo 
                                        || tipoControle == TipoControleCupons.Ambos)
                                    {
                                        _repository.AtualizarControleCuponsRetroativo(
                                            _filial, dataInicio, dataFim, 1, "", "");
                                    }

                                    break;
                                }
                                catch (DbException)
                                {
                                    if (i >= 2) { throw; }
                                    
                                    Thread.Sleep(1000);
                                }
                            }
                        }

                        // Moves on to the next part; the finally block still records this one.
                        continue;
                    }
                    finally
                    {
                        // Runs after success, failure and continue alike. It receives the part as
                        // loaded, since EnviarLoteCupom filters only its own copy of the
                        // reference.
                        _repository.InserirCuponsFilaEnviados(lista, null, statusCode.ToString());
                    }
                }

                // Returned whether or not parts failed, so a caller cannot tell a failed period
                // from a sent one by this value.
                return ultimaDataCupom;
            }
            
            // With no coupons, a retroactive row is still marked with status 1, while the normal
            // control is left to the caller.
            if (atualizaControle)
            {
                if (tipoControle == TipoControleCupons.Retroativo || tipoControle == TipoControleCupons.Ambos)
                {
                    _repository.AtualizarControleCuponsRetroativo(
                        _filial, dataInicio, dataFim, 1, "", "");
                }
            }

            return null;
        }

        /// <summary>
        /// Sends a single coupon outside the batch flow. Exceptions are swallowed, so the caller
        /// gets null on any failure, and the status code is recorded either way.
        /// </summary>
        public async Task<OKResponse> EnviarCupomSincrono(Cupom cupom)
        {
            int statusCode = 0;
            OKResponse response = null;

            try
            {
                response = await EnviarLoteCupom(new List<Cupom> {cupom});
                statusCode = (int) response.StatusCode;
            }
            catch (Exception ex)
            {
                if (ex is HttpPostException dex)
                    statusCode = (int) dex.GenericResponse.StatusCode;
            }
            finally
            {
                _repository.InserirCuponsFilaEnviados(new List<Cupom> {cupom}, null, statusCode.ToString());
            }

            return response;
        }

        private async Task<OKResponse> EnviarLoteCupom(IEnumerable<Cupom> lista)
        {
            // Coupons already recorded as sent are removed before posting; the resulting list may
            // be empty.
            lista = _repository.RemoverCuponsJaEnviadosDaLista(lista);

            return await ExportarLoteCupom(lista);
        }

        private async Task<OKResponse> ExportarLoteCupom(IEnumerable<Cupom> lote)
        {
            // The pending queue is created on every call, before the outcome of the send is known.
            string filaPendentes = _filaCupomRepository.CriarFila(
                TipoFila.pendentes, TipoIntegracao.MERCAFACIL, "cupons");

            try
            {
                var listaDtos = _mapper.Map<IEnumerable<CupomDto>>(lote);
                OKResponse response = await PostCouponsList(listaDtos);

                // A null or unsuccessful response is turned into an exception, so it follows the
                // same pending-queue path as a transport failure.
                if (response == null || !response.Success)
                {
                    throw new ArgumentException("Um ou mais cupons não foram aceitos no envio para a mercafacil");
                }

                return response;
            }
            catch (Exception ex)
            {
                // Every coupon of the batch goes to the pending queue. HTTP failures are logged as
                // warnings and other exceptions as errors with the exception attached. The
                // exception is then rethrown so the caller can record the status code.
                foreach (Cupom cupom in lote)
                {
                    _filaCupomRepository.InserirItemFila(filaPendentes, cupom);
                }

                var mensagem = "Erro ao enviar lista de cupons mercafácil, " +
                               "cupons enviados para a fila de pendentes 'mercafacil_cupons_pendentes'";
                if (ex is HttpPostException)
                {
                    Logger<ZenriVanDatabaseLogger>.LogWarning(mensagem);
                }
                else
                {
                    Logger<ZenriVanDatabaseLogger>.LogError(ex, mensagem);
                }
                
                throw;
            }
        }

        private async Task<OKResponse> PostCouponsList(IEnumerable<CupomDto> list)
        {
            // The Caixa of the first DTO is passed as the third argument; it is null when the list
            // is empty.
            return await ExecutePost<OKResponse>(list, "api/v2/coupons-list", list.FirstOrDefault()?.Caixa);
        }
    }
}
