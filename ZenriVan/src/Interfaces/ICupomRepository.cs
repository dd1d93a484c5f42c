/*
 * Declares coupon loading for integrations from two sources: named pending queues, filtered by
 * loja and optionally by date range, caixa, coupon number range and row limit, and full Cupom
 * batches per TipoIntegracao. Queue items can be prioritised one at a time or by a list of ids,
 * counted, and loaded with or without errors, and some loaders report progress through a
 * MelroNiaMonitorRealTimeLogger.
 */
using System;
using System.Collections.Generic;
using ZenriVan.DatabaseLoggers;
using ZenriVan.Enums;
using ZenriVan.Models;

namespace ZenriVan.Interfaces
{
    public interface ICupomRepository
    {
        void PriorizarItemFila(int id, bool valor, string filaPendentes);
        void PriorizarItensFila(List<int> id, bool valor, string filaPendentes);
        IEnumerable<CupomPendente> CarregarFilaPendentesComErro(int loja, string filaPendentes);
        IEnumerable<CupomPendente> CarregarFilaPendentes(int loja, string filaPendentes, DateTime dataInicio, DateTime dataFim, int? caixa = default,
            (int cupomInicial, int cupomFinal)? intervaloCupom = default, int? limit = default);
        IEnumerable<Cupom> CarregarLote(TipoIntegracao integracao, int loja, DateTime dataInicio, DateTime dataFim, bool apenasAutorizados = false, int? caixa = default,
            (int cupomInicial, int cupomFinal)? intervaloCupom = default, System.Action<Cupom> actionCupomAsync = default);
        IEnumerable<Cupom> CarregarProximosPendentes(TipoIntegracao integracao, int loja, string filaPendentes, MelroNiaMonitorRealTimeLogger realTimeLogger, int[] ignoreIds = null);
        long QuantidadeFilaPendentesComErro(int loja, string filaPendentes);
        long QuantidadeFilaPendentes(int loja, string filaPendentes);
        IEnumerable<Cupom> LoteCuponsNaoEnviados(int filial, TipoIntegracao tipoIntegracao, DateTime dataLimite, MelroNiaMonitorRealTimeLogger realTimeLogger);
        /// <summary>
        /// Hands back the pending date range of the named queue through two out parameters rather
        /// than through a return value.
        /// </summary>
        void RecuperaIntervaloPendentes(out DateTime dataInicio, out DateTime dataFim, string nomeFila);
    }
}
