/*
 * Wraps the SmartTEF repository's conclude and cancel operations. Any exception becomes a false
 * result after a log line is written with the branch, coupon, register, full message and stack
 * trace.
 */
using System;
using ZenriVan.Interfaces.SmartTEF;
using ZenriVan.Models.SmartTEF;
using EvneNex;
using EvneNex.Extensions;

namespace ZenriVan.Services.SmartTEF
{
    public class SmartTefService : ISmartTefService
    {
        public readonly ISmartTefRepository _smartTefRepository;

        public SmartTefService(ISmartTefRepository smartTefRepository)
        {
            _smartTefRepository = smartTefRepository;
        }

        /// <summary>
        /// Returns the repository's own result on success. A false result can therefore mean either
        /// a repository refusal or a logged exception, and callers cannot tell which.
        /// </summary>
        public bool ConcluirTranscao(TransacaoSmartTEF transacao)
        {
            try
            {
                return _smartTefRepository.ConcluirTransacao(transacao);
            }
            catch (Exception ex)
            {
                Util.CriarLog($"Erro ao processar conclusão da venda SmartTEF - 'loja: {transacao.Filial} - cupom: {transacao.Cupom} - caixa: {transacao.Caixa} ---{ex.MensagemCompleta()} {ex.StackTrace}");
                return false;
            }
        }

        /// <summary>
        /// Follows the same contract as ConcluirTranscao: any exception is logged and becomes
        /// false.
        /// </summary>
        public bool CancelarTranscao(TransacaoSmartTEF transacao)
        {
            try
            {
                return _smartTefRepository.CancelarTransacao(transacao);
            }
            catch (Exception ex)
            {
                Util.CriarLog($"Erro ao processar cancelamento da venda SmartTEF - 'loja: {transacao.Filial} - cupom: {transacao.Cupom} - caixa: {transacao.Caixa} ---{ex.MensagemCompleta()} {ex.StackTrace}");
                return false;
            }
        }
    }
}
