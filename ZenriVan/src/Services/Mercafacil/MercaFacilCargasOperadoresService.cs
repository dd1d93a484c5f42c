/*
 * Sends a branch's operator list to the Mercafacil API and records the outcome in the operator
 * export control. With a stored last export date, only operators changed since then are sent, and
 * nothing is sent when there are none. Without a date, the full list goes out.
 * EnviarListaOperadores waits for the post, then writes either the success time or the error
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
    public class MercaFacilCargasOperadoresService : BaseMercaFacilService, IOperadorExporter
    {
        private readonly int _filial;
        private readonly MercafacilCargasRepository _repository;

        public MercaFacilCargasOperadoresService(int filial) : base(filial)
        {
            _filial = filial;
            _repository = new MercafacilCargasRepository();
        }

        /// <summary>
        /// A full export passes default(DateTime), so a failure here stores that value as the
        /// control date.
        /// </summary>
        private async Task<OKResponse> ExportarOperadoresTotal()
        {
            ListaOperadores operadores = ListaOperadores.Todos(_filial);
            return await EnviarListaOperadores(operadores, default);
        }

        public async Task Exportar(MelroNiaMonitorRealTimeLogger realTimeLogger)
        {
            var dataUltimaExportacao = _repository.BuscarDataUltimaExportacao(
                TipoExportacao.Operadores, _filial);

            if (dataUltimaExportacao != null)
            {
                ListaOperadores operadores = ListaOperadores.Alteracoes(
                    (DateTime) dataUltimaExportacao, _filial);

                if (operadores.Operadores.Count > 0)
                {
                    await EnviarListaOperadores(operadores, (DateTime) dataUltimaExportacao);
                }
            }
            else
            {
                await ExportarOperadoresTotal();
            }
        }

        private async Task<OKResponse> EnviarListaOperadores(
            ListaOperadores operadores, DateTime dataUltimoEnvio)
        {
            // Taken before posting, so a success stores the time the send began rather than the
            // time it finished.
            DateTime dataAtual = DateTime.Now;

            // The continuation runs when the post completes, and .Result blocks until it returns.
            // A faulted task is unwrapped to its inner exception; a null or unsuccessful result is
            // recorded as an error with a plain Exception, whose message is the default text.
            OKResponse response = PostOperators(operadores).ContinueWith(t =>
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
                        if (t.Result.Success == false)
                        {
                            TrataErroEnvio(dataUltimoEnvio, new Exception());
                        }
                        else
                        {
                            TrataSucessoEnvio(dataAtual);
                        }
                    }
                }

                // A faulted post yields null instead of throwing, so Exportar never sees send
                // errors.
                return t.IsFaulted ? null : t.Result;
            }).Result;

            return response;
        }

        private async Task<OKResponse> PostOperators(ListaOperadores operators)
        {
            return await ExecutePost<OKResponse>(operators, "api/v2/operators", "");
        }

        /// <summary>
        /// Keeps the previous export date and sets the error flag. HTTP failures store the request
        /// and response bodies; other failures store only the message.
        /// </summary>
        private void TrataErroEnvio(DateTime dataUltimaExportacao, Exception ex)
        {
            if (ex is HttpPostException httpEx)
            {
                _repository.AtualizarControleOperadores(_filial, dataUltimaExportacao, true,
                    httpEx.GenericResponse.RequestBody, httpEx.GenericResponse.JsonResponse);
            }
            else
            {
                _repository.AtualizarControleOperadores(_filial, dataUltimaExportacao, 
                    true, "", ex.Message);
            }
        }

        private void TrataSucessoEnvio(DateTime dataEnvio)
        {
            _repository.AtualizarControleOperadores(_filial, dataEnvio, false, "", "");
        }
    }
}
