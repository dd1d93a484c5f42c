/*
 * Posts sales receipts to the CresceVendas v2 shops endpoint and records each attempt in queues.
 * Each receipt is mapped to a CupomDto, with a code's discount spread over its item lines, and
 * sent. The resulting status code is stored in an "enviados" queue built from the receipt's
 * DataHora, and failures go to the shared "pendentes" queue. The batch methods load the
 * cancelled-coupon service structure once, then process receipts one at a time and collect
 * non-zero results. The pending path respects a retry limit and removes receipts from the pending
 * queue once they are sent.
 */
using AutoMapper;
using ZenriVan.Exceptions;
using ZenriVan.Interfaces;
using ZenriVan.Models;
using ZenriVan.Models.CresceVendas.V2;
using ZenriVan.Repositories;
using RenveLio.Logging;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using EvneNex.Extensions;

namespace ZenriVan.Services.CresceVendas.V2.Cargas
{
    public class CuponsDiarioService : BaseCresceVendasService, Interfaces.CresceVendas.ICresceVendasExportacaoCupomService, IExportacaoCupomService
    {
        private readonly IMapper _mapper;
        private readonly IFilaRepository<BaseCupom> _filaCupomRepository;
        /// <summary>
        /// Used here only to load its structure before a batch starts.
        /// </summary>
        private readonly ICuponsCanceladosService _cuponsCanceladosService;

        public CuponsDiarioService(
           IMapper mapper,
          IIntegracaoRepository integracaoRepository,
          IFilaRepository<BaseCupom> filaCupomRepository,
          ICuponsCanceladosService cuponsCanceladosService
        ) : base(integracaoRepository)
        {
            this._mapper = mapper;
            this._filaCupomRepository = filaCupomRepository;
            _cuponsCanceladosService = cuponsCanceladosService;
        }

        public async Task<List<int>> ProcessarExportacaoManualLote(IEnumerable<Cupom> lote)
        {
            var erros = new List<int>();
            // Loaded once per batch, before any receipt is processed.
            _cuponsCanceladosService.CarregarEstrutura<IntegracaoTokenClientIdCredentials>();

            foreach (var cupom in lote)
            {
                var result = await this.ProcessarExportacaoManualCupom(cupom, Enums.TipoExportacaoDados.ASSINCRONO);

                // Non-zero values come from InserirItemFila via EnviarErroFilaPendentes and are
                // collected; sent, skipped or finally rejected receipts return 0.
                if (result != 0)
                {
                    erros.Add(result);
                }
            }

            return erros;
        }

        public async Task<List<int>> ProcessarExportacaoManualPendetesLote(IEnumerable<Cupom> lote)
        {
            var erros = new List<int>();
            _cuponsCanceladosService.CarregarEstrutura<IntegracaoTokenClientIdCredentials>();

            foreach (var cupom in lote)
            {
                var result = await this.ProcessarExportacaoManualCupomPendente(cupom, Enums.TipoExportacaoDados.ASSINCRONO);

                if (result != 0)
                {
                    erros.Add(result);
                }
            }

            return erros;
        }

        public async Task<int> ProcessarExportacaoManualCupom(Cupom cupom, Enums.TipoExportacaoDados tipoExportacaoDados)
        {
            var filaPendentes = this._filaCupomRepository.CriarFila(Enums.TipoFila.pendentes, Enums.TipoIntegracao.CRESCEVENDAS, "cupons");
            // The dynamic repository is built from the receipt's DataHora, so enviados queues are
            // separated by that date.
            var filaDinamicaRepository = new FilaDinamicaRepository<BaseCupom>(cupom.DataHora);
            var filaEnviados = filaDinamicaRepository.CriarFila(Enums.TipoFila.enviados, Enums.TipoIntegracao.CRESCEVENDAS, "cupons");

            int statusCode = 0;

            try
            {
                var cupomMap = MapearCupom(cupom);

                // A receipt already in enviados is not posted again; statusCode stays 0 and 0 is
                // returned.
                if (!filaDinamicaRepository.ContemItem(filaEnviados, cupom))
                {
                    var result = await ExportarCupom(cupomMap);
                    statusCode = (int)result.Code;
                }

                return 0;
            }
            catch (Exception ex)
            {
                // statusCode is passed by ref so the HTTP status read from the exception reaches
                // the finally block.
                return EnviarErroFilaPendentes(cupom, ex, ref statusCode, filaPendentes);
            }
            finally
            {
                // Runs after success or failure, so a receipt not yet listed is recorded with its
                // status code, or 0 when no code was obtained.
                if (!filaDinamicaRepository.ContemItem(filaEnviados, cupom))
                {
                    filaDinamicaRepository.InserirItemFila(filaEnviados, cupom, null, statusCode.ToString());
                }
            }
        }

        public async Task<int> ProcessarExportacaoManualCupomPendente(Cupom cupom, Enums.TipoExportacaoDados tipoExportacaoDados)
        {
            var filaPendentes = this._filaCupomRepository.CriarFila(Enums.TipoFila.pendentes, Enums.TipoIntegracao.CRESCEVENDAS, "cupons");
            var filaDinamicaRepository = new FilaDinamicaRepository<BaseCupom>(cupom.DataHora);
            var filaEnviados = filaDinamicaRepository.CriarFila(Enums.TipoFila.enviados, Enums.TipoIntegracao.CRESCEVENDAS, "cupons");

            int statusCode = 0;

            // Once the attempt count stored for this Rv, Caixa and DataHora exceeds
            // LimiteTentativasEnvio, the receipt is skipped with 0. int.Parse runs outside the
            // try, so a non-numeric Rv throws to the caller.
            if (this._filaCupomRepository.QuantidadeTentativas(filaPendentes, int.Parse(cupom.Rv), cupom.Caixa, cupom.DataHora) > this._filaCupomRepository.LimiteTentativasEnvio())
            {
                return 0;
            }

            try
            {
                var cupomMap = MapearCupom(cupom);

                var result = await ExportarCupom(cupomMap);
                statusCode = (int)result.Code;
                // The receipt leaves the pending queue only after a post that did not throw.
                this._filaCupomRepository.RemoverItemFila(filaPendentes, cupom);

                return 0;
            }
            catch (Exception ex)
            {
                // The counter is raised before EnviarErroFilaPendentes, which may then remove the
                // item or insert it again.
                this._filaCupomRepository.AumentarTentativas(filaPendentes, int.Parse(cupom.Rv), cupom.Caixa, cupom.DataHora);
                return EnviarErroFilaPendentes(cupom, ex, ref statusCode, filaPendentes);
            }
            finally
            {
                // Unlike the manual path, an existing enviados entry is updated with the latest
                // status code.
                if (!filaDinamicaRepository.ContemItem(filaEnviados, cupom))
                {
                    filaDinamicaRepository.InserirItemFila(filaEnviados, cupom, null, statusCode.ToString());
                }
                else
                {
                    filaDinamicaRepository.AtualizarItemFila(filaEnviados, cupom, null, statusCode.ToString());
                }
            }
        }

        private CupomDto MapearCupom(Cupom cupom)
        {
            var cupomMap = _mapper.Map<CupomDto>(cupom);

            // Total quantity per item code, used to split that code's discount over all lines with
            // the code.
            var contagemItens = cupomMap.Itens
                .GroupBy(i => i.Codigo)
                .ToDictionary(g => g.Key, g => g.Sum(i => i.Quantidade));

            cupomMap.Itens.ForEach(item =>
            {
                // Only the first discount carrying the item's code is applied.
                var desconto = cupomMap.Descontos.FirstOrDefault(d => d.Codigo == item.Codigo)?.Valor ?? 0;

                if (desconto != 0)
                {
                    var totalItens = contagemItens[item.Codigo];
                    // Example: a discount of 6 on code A with lines of quantity 2 and 1 gives a
                    // total of 3, so the lines lose 4 and 2.
                    var valorDesconto = (desconto / totalItens) * item.Quantidade;

                    item.TotalValue -= valorDesconto;
                }
            });

            return cupomMap;
        }

        private int EnviarErroFilaPendentes(Cupom cupom, Exception ex, ref int statusCode, string fila)
        {
            if (ex is HttpPostException httpEx)
            {
                JsonResponse jsonResponse = null;
                // The status is taken from the response even when its body is not valid JSON.
                statusCode = (int)httpEx.GenericResponse.StatusCode;
                try
                {
                    // A body that fails to parse leaves jsonResponse null, which falls through to
                    // queueing.
                    jsonResponse = JsonConvert.DeserializeObject<JsonResponse>(httpEx.GenericResponse.JsonResponse);
                }
                catch (Exception) { }

                // When the first error carries code 20103 or 21903, the receipt is removed from
                // the pending queue and 0 is returned, so it is not retried.
                if (jsonResponse?.response?.errors?.FirstOrDefault()?.code == 20103 || jsonResponse?.response?.errors?.FirstOrDefault()?.code == 21903)
                {
                    if (this._filaCupomRepository.ContemItem(fila, cupom))
                    {
                        this._filaCupomRepository.RemoverItemFila(fila, cupom);
                    }

                    return 0;
                }

                // Other API errors queue the receipt with the request body and response, and the
                // insert's return value becomes the error result.
                return _filaCupomRepository.InserirItemFila(fila, cupom, httpEx.GenericResponse.RequestBody, httpEx.GenericResponse.JsonResponse);
            }

            // Non-HTTP exceptions are queued with an empty body and the full exception message.
            return _filaCupomRepository.InserirItemFila(fila, cupom, "", ex.MensagemCompleta());
        }

        private async Task<FinalizacaoResponse> ExportarCupom(CupomDto cupom)
        {
            // Posts to the shops endpoint for the receipt's Loja and returns only the inner
            // Response.
            var response = await ExecutePost<TopResponse<FinalizacaoResponse>>(cupom, "admin/api/v2/shops", cupom.Loja);
            return response.Response;
        }

        /// <summary>
        /// Error, ErrorResponse and JsonResponse mirror only the parts of the API error body that
        /// EnviarErroFilaPendentes reads.
        /// </summary>
        private class Error
        {
            public string message { get; set; }
            public int code { get; set; }
        }

        private class ErrorResponse
        {
            public int code { get; set; }
            public List<Error> errors { get; set; }
        }

        private class JsonResponse
        {
            public ErrorResponse response { get; set; }
        }
    }
}
