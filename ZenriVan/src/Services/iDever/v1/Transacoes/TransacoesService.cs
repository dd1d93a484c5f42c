/*
 * Calls the iDever API for a point-of-sale transaction: customer lookup, balance,
 * pre-registration, item discounts, and cashback payment and cancellation. Each step is recorded
 * in the transaction repository under the branch and transaction id. Every remote call loads the
 * branch's iDever integration, builds its URL with PrepararEndpointTokens or
 * PrepararEndpointExtra, and blocks on the returned task. A false result from a repository write
 * becomes an ArgumentException carrying the database-connection message. Catch blocks unwrap one
 * level of InnerException before rethrowing, and the discount and cashback calls also log the
 * error and mark the transaction as failed.
 */
#region

using System;
using ZenriVan.Interfaces;
using ZenriVan.Interfaces.iDever;
using ZenriVan.Locales;
using ZenriVan.Locales.geral;
using ZenriVan.Models;
using ZenriVan.Models.iDever.Requests;
using ZenriVan.Models.iDever.Responses;
using RenveLio.Logging;
using ZenriVan.Enums;
using Newtonsoft.Json;
using ZenriVan.Enums.iDever;
using ZenriVan.Exceptions;

#endregion

namespace ZenriVan.Services.iDever.v1.Transacoes
{
    public class TransacoesService : BaseiDeverService, IIDeverTransacoesService
    {
        private readonly IIntegracaoRepository _integracaoRepository;
        private readonly IGalnoNor _logger;

        private readonly IIDeverTransacoesRepository _repository;
        private readonly IMensagensErros _mensagensErros;

        public TransacoesService(IIntegracaoRepository integracaoRepository, IIDeverTransacoesRepository repository, IGalnoNor logger) : base(integracaoRepository)
        {
            _repository = repository;
            _integracaoRepository = integracaoRepository;
            _logger = logger;
            // Error texts are always loaded in Brazilian Portuguese, whatever the caller's locale.
            _mensagensErros = Internacionalizacao.Carregar(Idioma.PT_BR).MensagensErros;
        }

        public TopResponse<IdentificacaoData> Identificar(string cpf, string rv, string caixa, int filial, string id = null)
        {
            try
            {
                var integracao = _integracaoRepository.CarregarIntegracao<IntegracaoTokenClientIdCredentials>(TipoIntegracao.IDEVER, filial);
                // .Result blocks until the call ends, and its failures arrive wrapped in an
                // AggregateException, which the catch below unwraps.
                var response = ExecuteGet<TopResponse<IdentificacaoData>>(PrepararEndpointTokens("pessoa/cpf/" + cpf, integracao), filial).Result;

                // The transaction is created from the lookup response, so if the GET throws, no
                // record is written.
                if (!_repository.CriarTransacao(filial, id, rv, caixa, cpf, response))
                {
                    throw new ArgumentException(_mensagensErros.MENSAGEM_ERRO_CONEXAO_BANCO);
                }

                return response;
            }
            catch (Exception ex)
            {
                // Only one level is unwrapped. The task wrapper from .Result gives way to the
                // underlying error, while the ArgumentException raised above has no inner
                // exception and is rethrown as it is.
                if (ex?.InnerException != null)
                {
                    ex = ex.InnerException;
                }

                throw ex;
            }
        }

        public bool CriarTransacaoOffline(string cpf, string rv, string caixa, int filial, string id)
        {
            try
            {
                // Creates the same record as Identificar without calling the service, with the
                // fixed text taking the place of the lookup response.
                if (!_repository.CriarTransacao(filial, id, rv, caixa, cpf, "transação Offline"))
                {
                    throw new ArgumentException(_mensagensErros.MENSAGEM_ERRO_CONEXAO_BANCO);
                }

                return true;
            }
            catch (Exception ex)
            {
                if (ex?.InnerException != null)
                {
                    ex = ex.InnerException;
                }

                throw ex;
            }
        }

        public TopResponse<SaldoData> ConsultarSaldo(string cpf, int filial)
        {
            try
            {
                var integracao = _integracaoRepository.CarregarIntegracao<IntegracaoTokenClientIdCredentials>(TipoIntegracao.IDEVER, filial);
                // The balance is only read, and nothing is written to the repository.
                return ExecuteGet<TopResponse<SaldoData>>(PrepararEndpointExtra("cashback/saldo?cpfCnpj=" + cpf, integracao), filial).Result;
            }
            catch (Exception ex)
            {
                if (ex?.InnerException != null)
                {
                    ex = ex.InnerException;
                }

                throw ex;
            }
        }

        public TopResponse<PreCadastroResponse> PreCadastro(PreCadastroDto preCadastro, string rv, string caixa, int filial, string id = null)
        {
            try
            {
                var integracao = _integracaoRepository.CarregarIntegracao<IntegracaoTokenClientIdCredentials>(TipoIntegracao.IDEVER, filial);
                // Nothing is written to the repository for a pre-registration.
                return ExecutePost<TopResponse<PreCadastroResponse>>(preCadastro, PrepararEndpointTokens("pessoa/precadastro", integracao), filial).Result;
            }
            catch (Exception ex)
            {
                if (ex?.InnerException != null)
                {
                    ex = ex.InnerException;
                }

                throw ex;
            }
        }

        public DescontosResponse ProcessarDescontos(DescontosDto descontos, string cpf, char acao, string rv, string caixa, int filial, string id = null)
        {
            // The id is settled before the try so that the error record in the catch refers to the
            // same generated id the update would have used.
            id ??= Guid.NewGuid().ToString();
            try
            {
                var integracao = _integracaoRepository.CarregarIntegracao<IntegracaoTokenClientIdCredentials>(TipoIntegracao.IDEVER, filial);
                var response = ExecutePost<DescontosResponse>(descontos, PrepararEndpointExtra("promocao/processardescontositens?cpf=" + cpf + "&acao=" + acao, integracao), filial).Result;

                // The serialized response is saved under the Descontos status. The last argument
                // is always true here, whereas the cashback methods pass true only when a CPF was
                // given.
                if (!_repository.AtualizarTransacao(filial, id, JsonConvert.SerializeObject(response), StatusTransacao.Descontos, cpf, true))
                {
                    throw new ArgumentException(_mensagensErros.MENSAGEM_ERRO_CONEXAO_BANCO);
                }

                return response;
            }
            catch (Exception ex)
            {
                // Only an HttpPostException carries the raw JSON the service sent back; for any
                // other exception the log line gets an empty string.
                string jsonRecebido = (ex as HttpPostException)?.GenericResponse.JsonResponse ?? "";
                _logger.LogError(ex, "Erro ao iniciar Transação iDever - " + jsonRecebido, "", true);
                // Marking the error is best effort: its own exception is swallowed, so the
                // exception that is rethrown is the original one.
                try { _repository.ErroTransacao(filial, id, rv, caixa); } catch { }

                if (ex?.InnerException != null)
                {
                    ex = ex.InnerException;
                }

                throw ex;
            }
        }

        public TopResponse<PagamentoCashbackResponse> PagamentoCashback(PagamentoCashbackDto descontos, string cpf, string rv, string caixa, int filial, string id)
        {
            // Declared outside the try so the catch can read the transaction id from a response
            // that arrived before the repository update failed.
            TopResponse<PagamentoCashbackResponse> response = null;
            try
            {
                var integracao = _integracaoRepository.CarregarIntegracao<IntegracaoTokenClientIdCredentials>(TipoIntegracao.IDEVER, filial);
                response = ExecutePost<TopResponse<PagamentoCashbackResponse>>(descontos, PrepararEndpointTokens("cashback/resgate", integracao), filial).Result;

                if (!_repository.AtualizarTransacao(filial, id, JsonConvert.SerializeObject(response), StatusTransacao.Cashback, cpf, !string.IsNullOrEmpty(cpf)))
                {
                    throw new ArgumentException(_mensagensErros.MENSAGEM_ERRO_CONEXAO_BANCO);
                }

                return response;
            }
            catch (Exception ex)
            {
                string jsonRecebido = (ex as HttpPostException)?.GenericResponse.JsonResponse ?? "";
                _logger.LogError(ex, "Erro ao pagar Cashback iDever - " + jsonRecebido, "", true);
                // The error is keyed by the transaction id from the service response when there is
                // one, otherwise by the id parameter.
                try { _repository.ErroTransacao(filial, response?.Data?.IdTransacao ?? id, rv, caixa); } catch { }

                if (ex?.InnerException != null)
                {
                    ex = ex.InnerException;
                }

                throw ex;
            }
        }

        public TopResponse CancelamentoCashback(CancelamentoCashbackDto descontos, string cpf, string rv, string caixa, int filial, string id)
        {
            try
            {
                var integracao = _integracaoRepository.CarregarIntegracao<IntegracaoTokenClientIdCredentials>(TipoIntegracao.IDEVER, filial);
                var response = ExecutePost<TopResponse>(descontos, PrepararEndpointTokens("cashback/resgate/cancelar", integracao), filial).Result;

                if (!_repository.AtualizarTransacao(filial, id, JsonConvert.SerializeObject(response), StatusTransacao.CancelamentoCashback, cpf, !string.IsNullOrEmpty(cpf)))
                {
                    throw new ArgumentException(_mensagensErros.MENSAGEM_ERRO_CONEXAO_BANCO);
                }

                return response;
            }
            catch (Exception ex)
            {
                string jsonRecebido = (ex as HttpPostException)?.GenericResponse.JsonResponse ?? "";
                _logger.LogError(ex, "Erro ao cancelar Cashback iDever - " + jsonRecebido, "", true);
                // The failure is keyed by the transaction id inside the request body, not by the
                // id parameter used for the update above.
                try { _repository.ErroTransacao(filial, descontos.IdTransacao, rv, caixa); } catch { }


                if (ex?.InnerException != null)
                {
                    ex = ex.InnerException;
                }

                throw ex;
            }
        }

        public void CancelarTransaction(int loja, string id, TipoCancelamento tipoCancelamento)
        {
            // Nothing is sent to the service. Only the stored transaction is marked cancelled,
            // with an empty text and the given cancellation type. With no try block, repository
            // exceptions reach the caller as thrown.
            if (!_repository.AtualizarTransacaoCancelamento(loja, id, "", tipoCancelamento))
            {
                throw new BusinessException("Não foi possível realizar o cancelamento da transação!");
            }
        }

        public bool ProcessarConclusaoVenda(ConclusaoVendaDto conclusao, string id, int filial)
        {
            try
            {
                // The steps run in order: digital coupon, then discounts, then vouchers. The
                // results of the first two are not checked, and the method returns only the
                // voucher step's result.
                _repository.ProcessarCupomDigital(conclusao, id, filial);
                _repository.ProcessarDescontos(conclusao, id, filial);
                return _repository.ProcessarVouchers(conclusao, id, filial);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, string.Format("Erro ao processar conclusão da venda idever '{0}' loja {1}", id, filial), id);
                // Logged with the sale id and branch, then rethrown as it is, without the
                // inner-exception unwrapping the other methods use.
                throw;
            }
        }
    }
}
