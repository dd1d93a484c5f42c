/*
 * Declares the operations a processes web-service client offers: voiding an invoice number range
 * both synchronously and asynchronously, updating records, running SQL and reading MonitNFCe
 * lists. Only signatures are fixed here, so each implementation decides transport and error
 * handling.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao;
using CydeRo.Model;
using EvneNex.Model.DTOs;

namespace CydeRo.Interfaces
{
    public interface IWSProcessosService
    {
        /// <summary>
        /// Voids the unused tax-invoice number range described by dadosInutilizacao.
        /// </summary>
        TopWsResponseDto<retInutNFe> InutilizarFaixaXML(InutilizacaoDto dadosInutilizacao);

        Task<bool> InitWsEnvioNFe();
        Task<RetornoWsProcessos> InutilizarFaixaAsync(InutilizacaoDto dadosInutilizacao);
        Task<RetornoWsProcessos> AtualizaTopWsAsync(TopWs topWs, int tipo);
        Task<RetornoWsProcessos> AtualizarMonitAsync(string caixa, string loja, string mesAno, string numeroInicial);
        Task<RetornoWsProcessos> AtualizarProcessosXMLAsync(string caixa, string loja, string mesAno, string numeroInicial);
        Task<RetornoWsProcessos> ExecutaSql(string sql);
        /// <summary>
        /// Unlike the update methods, which stop at numeroInicial, this lookup also takes
        /// numeroFinal.
        /// </summary>
        Task<List<MonitNFCe>> GetMonitAsync(string caixa, string loja, string mesAno, string numeroInicial, string numeroFinal);
        /// <summary>
        /// Filters by a DateTime rather than the mesAno string the other monit methods use.
        /// </summary>
        Task<List<MonitNFCe>> GetAllMonitInutilizadosAsync(DateTime data, string loja, string caixa);
    }
}
