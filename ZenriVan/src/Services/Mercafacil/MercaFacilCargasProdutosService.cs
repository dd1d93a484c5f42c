/*
 * Sends a branch's product list to the Mercafacil API and records the result in the product export
 * control. When a last export date is stored, only products changed since then are sent, and an
 * empty change list sends nothing. When no date is stored, every product is sent.
 * EnviarListaProdutos blocks on the post and then writes either the success time or the error
 * details.
 */
using ZenriVan.DatabaseLoggers;
using ZenriVan.Enums.Mercafacil;
using ZenriVan.Exceptions;
using ZenriVan.Interfaces.Mercafacil;
using ZenriVan.Models.Mercafacil;
using ZenriVan.Repositories.Mercafacil;
using System;
using System.Threading.Tasks;

namespace ZenriVan.Services.Mercafacil
{
    public class MercaFacilCargasProdutosService : BaseMercaFacilService, IProdutoExporter
    {
        private readonly int _filial;
        private readonly MercafacilCargasRepository _repository;

        public MercaFacilCargasProdutosService(int filial) : base(filial)
        {
            _filial = filial;
            _repository = new MercafacilCargasRepository();
        }

        /// <summary>
        /// A full export passes default(DateTime), so if it fails, that value is written as the
        /// control date.
        /// </summary>
        private async Task<OKResponse> ExportarProdutosTotal()
        {
            ListaProdutos produtos = ListaProdutos.Todos(_filial);
            return await EnviarListaProdutos(produtos, default);
        }

        public async Task Exportar(MelroNiaMonitorRealTimeLogger realTimeLogger)
        {
            var dataUltimaExportacao = _repository.BuscarDataUltimaExportacao(
                TipoExportacao.Produtos, _filial);

            if (dataUltimaExportacao != null)
            {
                ListaProdutos produtos = ListaProdutos.Alteracoes(
                    (DateTime) dataUltimaExportacao, _filial);

                if (produtos.Produtos.Count > 0)
                {
                    await EnviarListaProdutos(produtos, (DateTime) dataUltimaExportacao);
                }
            }
            else
            {
                await ExportarProdutosTotal();
            }
        }

        private async Task<OKResponse> EnviarListaProdutos(
            ListaProdutos produtos, DateTime dataUltimoEnvio)
        {
            // Captured before posting, so a success records when the send began, not when it
            // ended.
            DateTime dataAtual = DateTime.Now;

            // .Result blocks until the continuation finishes. A faulted task is unwrapped to its
            // inner exception; a null or unsuccessful result is logged as an error with a bare
            // Exception carrying the default message.
            OKResponse response = PostProducts(produtos).ContinueWith(t =>
            {
                if (t.IsFaulted)
                {
                    TrataErroEnvio(dataUltimoEnvio, t.Exception.InnerException);
                }
                else
                {
                    if (t.Result == null)
                    {
                        TrataErroEnvio(dataUltimoEnvio, new Exception());
                    }
                    else
                    {
                        if(t.Result.Success == false)
                        {
                            TrataErroEnvio(dataUltimoEnvio, new Exception());
                        }
                        else
                        {
                            TrataSucessoEnvio(dataAtual);
                        }
                    }
                }

                // A faulted post yields null rather than throwing, so Exportar never sees send
                // errors.
                return t.IsFaulted ? null : t.Result;
            }).Result;

            return response;
        }

        private async Task<OKResponse> PostProducts(ListaProdutos products)
        {
            return await ExecutePost<OKResponse>(products, "api/v2/products", "");
        }

        /// <summary>
        /// Leaves the date at the previous export and sets the error flag. HTTP failures store the
        /// request and response bodies; other failures store only the message.
        /// </summary>
        private void TrataErroEnvio(DateTime dataUltimaExportacao, Exception ex)
        {
            if (ex is HttpPostException httpEx)
            {
                _repository.AtualizarControleProdutos(_filial, dataUltimaExportacao, true,
                    httpEx.GenericResponse.RequestBody, httpEx.GenericResponse.JsonResponse);
            }
            else
            {
                _repository.AtualizarControleProdutos(_filial, dataUltimaExportacao, 
                    true, "", ex.Message);
            }
        }

        private void TrataSucessoEnvio(DateTime dataEnvio)
        {
            _repository.AtualizarControleProdutos(_filial, dataEnvio, false, "", "");
        }
    }
}
