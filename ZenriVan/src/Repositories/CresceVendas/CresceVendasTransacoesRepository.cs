/*
 * Writes CresceVendas sale transactions to a shared transaction log. It builds Transacao records
 * and hands creation, error marking and status updates to a TransacoesRepository tagged with the
 * CresceVendas integration. Every method stamps the time with DateTime.Now itself, so callers
 * never pass dates.
 */
using EvneNex.DB;
using ZenriVan.Enums;
using ZenriVan.Enums.CresceVendas;
using ZenriVan.Interfaces.CresceVendas;
using ZenriVan.Models;
using System;
using Newtonsoft.Json;

namespace ZenriVan.Repositories.CresceVendas
{
    /// <summary>
    /// The same transaction-log wrapper as the iDever one, tagged CRESCEVENDAS. It has no
    /// cancellation update.
    /// </summary>
    public class CresceVendasTransacoesRepository : ICresceVendasTransacoesRepository
    {
        private readonly TransacoesRepository _transacoesRepository;

        public CresceVendasTransacoesRepository()
        {
            // One inner repository is built per instance, and every method uses it.
            _transacoesRepository = new TransacoesRepository(TipoIntegracao.CRESCEVENDAS, "");
        }

        public bool CriarTransacao(int loja, string id, string rv, string caixa, string cpf, object response)
        {
            // The whole response object is kept as JSON text in JsonRetorno.
            var jsonSerializado = JsonConvert.SerializeObject(response);
            // One timestamp feeds all three date fields. Convert.ToInt16(loja) throws
            // OverflowException outside the Int16 range.
            var dataAgora = DateTime.Now;
            // A new transaction starts with Status 0 and PossuiErro false.
            var transacao = new Transacao()
            {
                Data = dataAgora,
                DataRequisicao = dataAgora,
                HoraRequisicao = dataAgora.ToString("HH:mm:ss"),
                Id = id,
                Rv = rv,
                Caixa = caixa,
                Cpf = cpf,
                Loja = Convert.ToInt16(loja),
                JsonRetorno = jsonSerializado,
                Status = 0,
                PossuiErro = false
            };

            // The result is whatever the shared repository returns for the insert.
            return _transacoesRepository.CriarTransacao(transacao);
        }

        public bool ErroTransacao(int loja, string id, string rv, string caixa)
        {
            return _transacoesRepository.ErroTransacao(loja, id, rv, caixa, DateTime.Now);
        }

        /// <summary>
        /// This overload passes only loja and id, leaving rv and caixa out of the error call.
        /// </summary>
        public bool ErroTransacao(int loja, string id)
        {
            return _transacoesRepository.ErroTransacao(loja, id, DateTime.Now);
        }

        /// <summary>
        /// cpf and indentificar are passed through unchanged.
        /// </summary>
        public bool AtualizarTransacao(int loja, string id, string jsonResponse, StatusTransacao status, string cpf, bool indentificar)
        {
            // The enum is stored as its integer value.
            return _transacoesRepository.AtualizarTransacao(loja, id, DateTime.Now, jsonResponse, (int)status, cpf, indentificar);
        }
    }
}
