/*
 * Completes a CresceVendas sale by marking the stored transaction as finished and then storing the
 * sale's discounts. It also offers a lookup of stored discounts by branch, date, coupon and
 * register. Errors in completion are logged with the transaction id and rethrown.
 */
using ZenriVan.DatabaseLoggers;
using ZenriVan.Interfaces.CresceVendas;
using ZenriVan.Locales;
using ZenriVan.Locales.geral;
using ZenriVan.Models.CresceVendas.V2;
using RenveLio.Logging;
using System;
using System.Collections.Generic;

namespace ZenriVan.Services.CresceVendas.V2.Transacoes
{
    public class ConclusaoVendaService : IConclusaoVendaService
    {
        private readonly IConclusaoVendaRepository _repository;
        private readonly ICresceVendasTransacoesRepository _transacoesRepository;
        private readonly IMensagensErros _mensagensErros;
        private readonly IGalnoNor _logger;
        public ConclusaoVendaService(
            IConclusaoVendaRepository repository,
            ICresceVendasTransacoesRepository transacoesRepository,
            IMensagensErros mensagensErros,
            IGalnoNor logger)
        {
            _repository = repository;
            _transacoesRepository = transacoesRepository;
            _mensagensErros = mensagensErros;
            _logger = logger;
        }

        public bool ProcessarConclusaoVenda(ConclusaoVenda conclusao, string id, int filial)
        {
            try
            {

                // The order matters: the status is set to Finalizado before the discounts are
                // stored. If ProcessarDescontos then fails, the transaction stays finished without
                // its discounts. A false result from the update becomes an exception with the
                // database-connection message, which the catch below logs and rethrows.
                if (!_transacoesRepository.AtualizarTransacao(filial, id, "", Enums.CresceVendas.StatusTransacao.Finalizado, "", true))
                {
                    throw new ArgumentException(_mensagensErros.MENSAGEM_ERRO_CONEXAO_BANCO);
                }

                // The repository's bool becomes the method's result; a false here is returned as
                // is and is not logged.
                return _repository.ProcessarDescontos(conclusao.Descontos, id, filial);
            }
            catch (Exception e)
            {
                _logger.LogError(e, $"Erro ao processar conclusão da venda '{id}' loja {filial}", id, false);
                throw;
            }
        }

        /// <summary>
        /// Pure pass-through to the repository, with no logging or error handling.
        /// </summary>
        public List<DescontoDto> BuscarDescontos(int filial, DateTime data, string cupom, int caixa)
        {
            return _repository.BuscarDescontos(filial, data, cupom, caixa);
        }
    }
}
