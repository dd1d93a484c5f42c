/*
 * Runs each step of a remote transaction lifecycle (start, pre-apply, message, apply, confirm,
 * cancel) as a POST through the inherited ExecutePost, and records each step's response and status
 * locally through MercafacilTransacoesRepository. StartTransaction generates the transaction id
 * and stores it with caixa, rv and loja before any request. Later steps look up caixa by that id
 * and loja, so they rely on the start row existing. Every method except MessageTransaction marks
 * the transaction as errored with ErroTransacao on any exception and rethrows it. A failed local
 * write becomes a BusinessException with a fixed message. The extension class creates the backing
 * MySQL-style tables with CREATE TABLE IF NOT EXISTS on first use and remembers this in static
 * state for the rest of the process.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using EvneNex;
using EvneNex.DB;
using EvneNex.Extensions;
using EvneNex.Model;
using ZenriVan.Enums;
using ZenriVan.Enums.Mercafacil;
using ZenriVan.Exceptions;
using ZenriVan.Models.Mercafacil;
using ZenriVan.Repositories.Mercafacil;

namespace ZenriVan.Services.Mercafacil
{
    /// <summary>
    /// Keeps one repository instance for the life of the service; the filial given to the
    /// constructor is passed straight to the base service.
    /// </summary>
    public class MercaFacilTransacoesService : BaseMercaFacilService
    {
        private readonly MercafacilTransacoesRepository _repository;
        /// <summary>
        /// Thrown whenever a repository write reports false, so the caller sees a database problem
        /// rather than a remote one.
        /// </summary>
        private const string MENSAGEM_ERRO_CONEXAO_BANCO = "Não foi possível conectar no Banco de dados para gravar a transação. Entre em contato com o suporte técnico!";

        public MercaFacilTransacoesService(int filial)
            : base(filial)
        {
            this._repository = new MercafacilTransacoesRepository();
        }

        public async Task<MensageriaResponse> StartTransaction(int loja, string versaoPdv, Cliente cliente, string caixa, string rv)
        {
            // The id is created outside the try so the catch block can mark the same id as errored
            // even when the failure happens before or during the POST.
            var transactionIdObj = Guid.NewGuid();
            try
            {
                // The id must be stored before the request is sent; if GravarId returns false, no
                // POST is made and the BusinessException below is thrown instead.
                if (this._repository.GravarId(transactionIdObj, caixa, rv, DateTime.Now, loja))
                {
                    // The request sends the locally generated id together with the customer, so
                    // the remote side and the local table share one key.
                    var requestObj = new
                    {
                        Cliente = cliente,
                        TransactionIdGenerated = transactionIdObj
                    };
                    Util.CriarLog("Executando POST MensageriaResponse", "", "", false, false, false, false, TipoLog.NoSpecified);
                    var objResponse = await ExecutePost<MensageriaResponse>(requestObj, "api/v2.2/transaction/start", transactionIdObj.ToString(), versaoPdv, caixa, true);
                    // A failed save of the start response throws inside the try, so it is also
                    // logged and marked as errored by the catch below.
                    if (!this._repository.CriarTransacao(loja, transactionIdObj.ToString(), objResponse,rv,caixa)) throw new BusinessException(MENSAGEM_ERRO_CONEXAO_BANCO);
                    return objResponse;
                }
                throw new BusinessException(MENSAGEM_ERRO_CONEXAO_BANCO);
            }
            catch (Exception e)
            {
                
                // This catch also receives the BusinessExceptions thrown above, not only HTTP
                // failures; the full message and stack trace are logged before the transaction is
                // flagged and the original exception is rethrown.
                Util.CriarLog("Erro POST MensageriaResponse " + e.MensagemCompleta() + " " + e.StackTrace, "", "", false, false, false, false, TipoLog.NoSpecified);
                this._repository.ErroTransacao(loja, transactionIdObj.ToString());
                throw;
            }
        }

        public async Task<MensageriaResponse> PreApplyTransaction(int loja, string versaoPdv, Carrinho carrinho)
        {
            try
            {
                // The register number comes from the row written at start, looked up by the cart's
                // TransactionId and loja.
                string caixa = this._repository.CaixaTransacao(carrinho.TransactionId, loja);
                var responseObj = await ExecutePost<MensageriaResponse>(carrinho, "api/v2.2/transaction/pre-apply", carrinho.TransactionId, versaoPdv, caixa);
                // Pre-apply records an empty cpf and identificar as true; only the confirm steps
                // store a caller-supplied cpf.
                if (this._repository.AtualizarTransacao(loja, carrinho.TransactionId, responseObj, StatusTransacao.PreApply,"",true))
                    return responseObj;
                throw new BusinessException(MENSAGEM_ERRO_CONEXAO_BANCO);
            }
            catch (Exception)
            {
                this._repository.ErroTransacao(loja, carrinho.TransactionId);
                throw;
            }
        }

        public async Task<MensageriaResponse> MessageTransaction(MensageriaRequest request, int loja, string versaoPdv, string caixa)
        {
            // Nothing is written to the repository here and there is no catch, so failures reach
            // the caller without the transaction being flagged; request.Id serves as the
            // transaction id for the call.
            return await ExecutePost<MensageriaResponse>(request, "api/v2.2/transaction/message", request.Id, versaoPdv,caixa);
        }

        public async Task<OKResponse> ConfirmTransaction(int loja, string versaoPdv, string id,string cpf, bool identificar)
        {
            try
            {
                var request = new
                {
                    TransactionId = id
                };
                string caixa = this._repository.CaixaTransacao(id, loja);
                var responseObj = await ExecutePost<OKResponse>(request, "api/v2.2/transaction/confirm", id, versaoPdv,caixa);
                // The cpf and identificar values from the caller are saved together with the
                // Confirm status.
                if (this._repository.AtualizarTransacao(loja, id, responseObj, StatusTransacao.Confirm,cpf,identificar))
                    return responseObj;
                throw new BusinessException(MENSAGEM_ERRO_CONEXAO_BANCO);
            }
            catch (Exception)
            {
                this._repository.ErroTransacao(loja, id);
                throw;
            }
        }

        /// <summary>
        /// Confirms a sale locally without any HTTP call, so it needs rv and caixa from the caller
        /// instead of reading caixa from the repository.
        /// </summary>
        public async Task<OKResponse> ConfirmTransactionFinished(int loja, string id, string cpf, bool identificado, string rv, string caixa)
        {
            try
            {

                // Repeated calls are idempotent: if the stored status is already Confirm, success
                // is returned with an explanatory message and nothing is written again.
                if (this._repository.ConsutaStatusTransacao(id,loja) == (int)StatusTransacao.Confirm)
                {
                    
                    return new OKResponse
                    {
                       Success = true,
                       Complete = true,
                       Message = "Venda já processada em uma chamada anterior"
                    };
                }

				// This fixed message object is stored as the transaction's response in place of a
				// remote reply.
				var completeObj = new
                {
                    Messages = "Comunicação realizada via PDV"
                };
                this._repository.CriarTransacao(loja, id, completeObj, rv, caixa);
				// The status update passes null as the response, so the stored response comes only
				// from the CriarTransacao call above.
				if (this._repository.AtualizarTransacao(loja, id, null, StatusTransacao.Confirm, cpf, identificado))
                    return new OKResponse
                    {
                        Success = true,
                        Complete = true,
                    };
                throw new BusinessException(MENSAGEM_ERRO_CONEXAO_BANCO);
            }
            catch (Exception)
            {
                this._repository.ErroTransacao(loja, id);
                throw;
            }
        }

        public async Task<OKResponse> CancelTransaction(int loja, string versaoPdv, string id,TipoCancelamento tipoCancelamento)
        {
            try
            {
                var request = new
                {
                    TransactionId = id
                };
                OKResponse responseObj = null;
                var caixa = this._repository.CaixaTransacao(id, loja);
                // For ExclusivamenteNaPdv the remote cancel is skipped and responseObj stays null,
                // but the cancellation is still recorded locally with the chosen type.
                if (tipoCancelamento != TipoCancelamento.ExclusivamenteNaPdv)
                    responseObj = await ExecutePost<OKResponse>(request, "api/v2.2/transaction/cancel", id, versaoPdv,caixa);
                if (this._repository.AtualizarTransacaoCancelamento(loja, id, responseObj,tipoCancelamento))
                    return responseObj ?? new OKResponse {Success = true};
                throw new BusinessException(MENSAGEM_ERRO_CONEXAO_BANCO);
            }
            catch (Exception)
            {
                this._repository.ErroTransacao(loja, id);
                throw;
            }
        }

        public async Task<OKResponse> ConfirmTransactionCancelled(int loja,string id, TipoCancelamento tipoCancelamento)
        {
            try
            {
                string caixa = this._repository.CaixaTransacao(id, loja);
                // Only the local cancellation record is updated, with a null response; no request
                // is sent.
                if (this._repository.AtualizarTransacaoCancelamento(loja, id, null, tipoCancelamento))
                    return new OKResponse { Success = true };
                throw new BusinessException(MENSAGEM_ERRO_CONEXAO_BANCO);
            }
            catch (Exception)
            {
                this._repository.ErroTransacao(loja, id);
                throw;
            }
        }

        public async Task<DescontoResponse> ApplyTransaction(int loja, string versaoPdv, string id)
        {
            try
            {
                var request = new
                {
                    TransactionId = id
                };
                string caixa = this._repository.CaixaTransacao(id, loja);
                var responseObj = await ExecutePost<DescontoResponse>(request, "api/v2.2/transaction/apply", id, versaoPdv,caixa);
                // Apply uses the same update as pre-apply, with an empty cpf and identificar true,
                // but stores the Apply status and a DescontoResponse.
                if (this._repository.AtualizarTransacao(loja, id, responseObj, StatusTransacao.Apply, "", true))
                    return responseObj;
                throw new BusinessException(MENSAGEM_ERRO_CONEXAO_BANCO);
            }
            catch (Exception e)
            {
                this._repository.ErroTransacao(loja, id);
                // The log line includes the transaction id, so an apply failure can be matched to
                // its row after ErroTransacao has flagged it.
                Util.CriarLog($"Erro ao realizar o apply da transação Mercafacil ({id}): {e?.ToString()} - {e.StackTrace}");
                throw;
            }
        }
    }

    /// <summary>
    /// Each method returns a fixed table name and runs its CREATE statement only until it first
    /// succeeds in this process. The flag is set after the statement, so if ExecutaInstrucaoSQL
    /// throws, the next call tries again.
    /// </summary>
    public static class NomesTabelaMercafacilServiceExtension
    {
        private static bool _criadaTransacoesIds = false;
        public static string TabelaMercafacilTransacoesIds(this NomesTabelaService service)
        {
            if (_criadaTransacoesIds) return "mercafacil_transacoes_id";
            // id is CHAR(36), which is exactly the length of a Guid in its hyphenated string form,
            // as produced by transactionIdObj.ToString().
            var sql = @"CREATE TABLE IF NOT EXISTS `mercafacil_transacoes_id` (`id` CHAR(36) NOT NULL,`caixa` CHAR(3) NOT NULL,`cupom` VARCHAR(10) NOT NULL,`data` DATE NOT NULL,`loja` INT(11) NOT NULL,PRIMARY KEY (`id`))";
            DBHelper.ExecutaInstrucaoSQL(sql, false);
            _criadaTransacoesIds = true;
            return "mercafacil_transacoes_id";
        }

        private static bool _criadaMercafacilPendentes = false;
        public static string TabelaMercafacilCuponsPendentes(this NomesTabelaService service)
        {
            if (_criadaMercafacilPendentes) return "mercafacil_cupons_pendentes";
            // The composite key allows one pending row per coupon, register and store on each
            // date.
            var sql = @"CREATE TABLE IF NOT EXISTS `mercafacil_cupons_pendentes` (`data` DATE NOT NULL,`cupom` VARCHAR(50) NOT NULL,`caixa` CHAR(3) NOT NULL,`loja` INT NOT NULL,`json_envio` MEDIUMTEXT NULL DEFAULT NULL,`json_resposta`  MEDIUMTEXT NULL DEFAULT NULL,PRIMARY KEY (`data`, `cupom`, `caixa`, `loja`))";
            DBHelper.ExecutaInstrucaoSQL(sql, false);
            _criadaMercafacilPendentes = true;
            return "mercafacil_cupons_pendentes";
        }

        private static bool _criadaMercafacilCancelamentosPendentes = false;
        public static string TabelaMercafacilCancelamentosPendentes(this NomesTabelaService service)
        {
            if (_criadaMercafacilCancelamentosPendentes) return "mercafacil_cancelamentos_pendentes";
            // Pending cancellations are keyed only by coupon and loja, with no date or register.
            var sql = @"CREATE TABLE IF NOT EXISTS `mercafacil_cancelamentos_pendentes` (`coupon` VARCHAR(50) NOT NULL,`loja` INT(11) NOT NULL,`json_envio` MEDIUMTEXT NULL DEFAULT NULL,`json_resposta`  MEDIUMTEXT NULL DEFAULT NULL,PRIMARY KEY (`coupon`, `loja`))";
            DBHelper.ExecutaInstrucaoSQL(sql, false);
            _criadaMercafacilCancelamentosPendentes = true;
            return "mercafacil_cancelamentos_pendentes";
        }

        /// <summary>
        /// Holds the log table names already created in this process, since each filial and month
        /// gets its own table.
        /// </summary>
        static System.Collections.Generic.List<string> _criadasLogMercafacil { get; } = new System.Collections.Generic.List<string>();
        public static string TabelaLogMercafacil(this NomesTabelaService service, int filial, DateTime data)
        {
            // The filial is padded to at least three digits and the date becomes two-digit year
            // plus two-digit month; for example, filial 7 gives "log007mercafacil" followed by
            // those four digits, and filial 1234 keeps all four of its digits.
            var tabela = string.Format("log{0:000}mercafacil{1:yyMM}", filial, data);
            if (!_criadasLogMercafacil.Contains(tabela))
            {
                // tipo_cancelamento may be null, and identificar defaults to 1 when a row does not
                // set it.
                string sql = @"CREATE TABLE IF NOT EXISTS `"+tabela+"` " +
                             "(`id` CHAR(36) NOT NULL,`rv` VARCHAR(10) NOT NULL DEFAULT '',`caixa` VARCHAR(5) NOT NULL DEFAULT '',`loja` SMALLINT(3) NOT NULL,`data` DATE NULL DEFAULT NULL,`status` SMALLINT(1) NOT NULL DEFAULT '0',`tipo_cancelamento` SMALLINT(2) DEFAULT NULL,`cpf` VARCHAR(14) NOT NULL DEFAULT '',`json_retorno` LONGTEXT NULL DEFAULT NULL ,`possui_erro` SMALLINT(1) NOT NULL DEFAULT '0',`data_requisicao` DATE NULL DEFAULT NULL,`hora_requisicao` VARCHAR(8) NOT NULL DEFAULT '',`identificar` SMALLINT(1) NOT NULL DEFAULT 1, PRIMARY KEY (`id`))" +
                             "COMMENT='Start=0, PreApply=1, Apply=2, Confirm=3,Cancel=4'";
                DBHelper.ExecutaInstrucaoSQL(sql, false);
                // The name is recorded only after the statement succeeds, so a failed creation is
                // tried again on the next call for the same filial and month.
                _criadasLogMercafacil.Add(tabela);
            }
            return tabela;
        }

    }
}
