/*
 * Starts CresceVendas transactions and passes balance and manual coupon export requests on to
 * other services. Starting a transaction posts the cart to the shops endpoint, then stores the
 * returned shop id with the receipt, register, user registration and response. Any failure in that
 * sequence is logged and recorded as an error transaction before it is rethrown. Error messages
 * come from the PT_BR locale loaded in the constructor, not from injection.
 */
using ZenriVan.Exceptions;
using ZenriVan.Interfaces;
using ZenriVan.Interfaces.CresceVendas;
using ZenriVan.Locales;
using ZenriVan.Locales.geral;
using ZenriVan.Models;
using ZenriVan.Models.CresceVendas.V2;
using RenveLio.Logging;
using Newtonsoft.Json;
using System;
using System.Threading.Tasks;

namespace ZenriVan.Services.CresceVendas.V2.Transacoes
{
    public class TransacoesService : BaseCresceVendasService, ICresceVendasTransacoesService
    {
        private readonly ICresceVendasTransacoesRepository _repository;
        private readonly ICadastroUsuarioService _usuarioService;
        private readonly IMensagensErros _mensagensErros;
        private readonly IGalnoNor _logger;
        private readonly ICresceVendasExportacaoCupomService _exportacaoCupomService;

        public TransacoesService(IGalnoNor logger, IIntegracaoRepository integracaoRepository, ICresceVendasTransacoesRepository transacoesRepository, ICadastroUsuarioService usuarioService, ICresceVendasExportacaoCupomService exportacaoCupomService)
            : base(integracaoRepository)
        {
            _logger = logger;
            _repository = transacoesRepository;
            _usuarioService = usuarioService; 
            _mensagensErros = Internacionalizacao.Carregar(Idioma.PT_BR).MensagensErros;
            _exportacaoCupomService = exportacaoCupomService;
        }

        public async Task<DescontosResponse> IniciarTransacao(CarrinhoDto carrinho, string rv, string caixa, int filial)
        {
            DescontosResponse result = null;
            try
            {
                result = (await ExecutePost<TopResponse<DescontosResponse>>(carrinho, "admin/api/v2/shops", filial)).Response;

                if (!_repository.CriarTransacao(filial, result.ShopId, rv, caixa, carrinho.Registro, result))
                {
                    throw new ArgumentException(_mensagensErros.MENSAGEM_ERRO_CONEXAO_BANCO);
                }

                return result;
            }
            catch (Exception e)
            {
                // If the post itself failed, result is still null and there is no shop id, so a
                // new GUID keys the error record. If only storing failed, the returned ShopId is
                // reused.
                var id = result == null ? Guid.NewGuid().ToString() : result.ShopId;
                // For an HttpPostException the raw JSON answer of the API is appended to the log
                // message; other exceptions append nothing.
                _logger.LogError(e, $"Erro ao iniciar Transação Cresce Vendas - {((e is HttpPostException ex) ? ex.GenericResponse.JsonResponse : "")}", "", true);

                // Any error while recording the failure is swallowed, so the exception rethrown
                // below is always the original one.
                try
                {
                    _repository.ErroTransacao(filial, id, rv, caixa);
                }
                catch (Exception)
                {
                    //Ignora
                }

                throw;
            }
        }

        public async Task<SaldoResponse> ConsultarSaldo(Saldo saldo, string id, int filial)
        {
            try
            {
                return await _usuarioService.ConsultarSaldo(saldo, filial);
            }
            catch (Exception e)
            {
                _logger.LogError(e, $"Erro ao consultar saldo do usuário '{saldo.Registro}' para a transação {id}", "", true);
                throw;
            }
        }

        /// <summary>
        /// An export result of 0 is reported as status 200; any other value passes through, e.g.
        /// 500 gives { status = 500 }. The export type is forwarded unchanged.
        /// </summary>
        public async Task<object> ProcessarExportacaoManualCupom(Cupom cupom, Enums.TipoExportacaoDados sINCRONO)
        {
            var resultCupomService = await _exportacaoCupomService.ProcessarExportacaoManualCupom(cupom, sINCRONO);
            int status = 200;
            if (resultCupomService != 0)
            {
                status = resultCupomService;
            }

           return new { status };
        }
    }
}
