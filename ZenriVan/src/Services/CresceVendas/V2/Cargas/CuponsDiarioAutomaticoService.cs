/*
 * Exports a branch's coupons to CresceVendas automatically, in one-day windows, from the last
 * saved control date up to the moment the run starts. Each window's batch is loaded from the
 * coupon repository, and each coupon is exported asynchronously in turn. Right after each coupon,
 * the control advances past that coupon's time, so a later run resumes after the last coupon
 * handled. A thrown exception stops the run and flags the control as errored, keeping its stored
 * date.
 */
using ZenriVan.Enums;
using ZenriVan.Interfaces;
using ZenriVan.Models;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ZenriVan.Services.CresceVendas.V2.Cargas
{
    public class CuponsDiarioAutomaticoService : IExportacaoCupomAutomaticoService
    {
        private readonly IExportacaoCupomService _cuponsDiarioService;
        private readonly ICupomRepository _cupomRepository;
        private readonly IControleRepository _controleRepository;
        private const string NOME_CONTROLE = "crescevendas_controle_cuponsdiario";
        public CuponsDiarioAutomaticoService(IExportacaoCupomService cuponsDiarioService, IControleRepository controleRepository, ICupomRepository cupomRepository) 
        {
            _cuponsDiarioService = cuponsDiarioService;
            _controleRepository = controleRepository;
            _cupomRepository = cupomRepository;
            // Created in the constructor so the control exists before any date lookup.
            _controleRepository.CriarControle(NOME_CONTROLE);
        }

        ///<inheritdoc/>
        public async Task<bool> ProcessarExportacaoAutomatica(int filial)
        {
            DateTime dataLimite = DateTime.Now;

            DateTime? dataConsulta = _controleRepository.BuscarDataUlitimaExportacaoControle(NOME_CONTROLE, filial);
            // With no saved date the run starts at midnight today, so earlier days are not
            // exported on a first run.
            DateTime ultimaDataExportada = dataConsulta.HasValue ? dataConsulta.Value : dataLimite.Date;

            try
            {
                DateTime dataConsultaAuxiliar = ultimaDataExportada;
                while (dataConsultaAuxiliar <= dataLimite)
                {
                    if (dataConsultaAuxiliar > dataLimite) { dataConsultaAuxiliar = dataLimite; }

                    // Windows are one day long and capped at the run start. For example, a last
                    // date of yesterday 08:00 and a run start of today 10:00 give yesterday
                    // 08:00–today 08:00, then today 08:00:01–10:00. The next start, 10:00:01, is
                    // past the limit, so the loop ends.
                    var dataFimLote = dataConsultaAuxiliar.AddDays(1);
                    if (dataFimLote > dataLimite) { dataFimLote = dataLimite; }


                    var lote = _cupomRepository.CarregarLote(TipoIntegracao.CRESCEVENDAS, filial, dataConsultaAuxiliar, dataFimLote);
                    await ProcessarExportacaoAutomaticaLote(lote);

                    // The next window begins one second after this one's end.
                    dataConsultaAuxiliar = dataFimLote.AddSeconds(1);

                    //Espera 10 segundos para processar o próximo lote para não sobrecarregar o envio dos cupons
                    System.Threading.Thread.Sleep(10000);
                }
                return true;
            }
            catch (Exception ex)
            {
                // On error the control keeps the last saved progress (or the date this run started
                // from), with the error flag set.
                DateTime dataProgresso = _controleRepository.BuscarDataUlitimaExportacaoControle(NOME_CONTROLE, filial) ?? ultimaDataExportada;
                AtualizaControle(filial, dataProgresso, true, "", "Ocorreu um erro inesperado ao carregar o lote: " + ex.Message + " " + ex.StackTrace);
                return false;
            }
        }

        private async Task<bool> ProcessarExportacaoAutomaticaLote(IEnumerable<Cupom> lote)
        {
            foreach (var cupom in lote)
            {
                await _cuponsDiarioService.ProcessarExportacaoManualCupom(cupom, TipoExportacaoDados.ASSINCRONO);

                // Uses the coupon's Loja as the branch key, and one second past the coupon's time
                // as the resume point. If a later export throws, the control still holds the time
                // of the last coupon whose call returned.
                AtualizaControle(cupom.Loja, cupom.DataHora.AddSeconds(1), false);
            }
            return true;
        }

        private bool AtualizaControle(int filial, DateTime data, bool possuiErro, string jsonEnvio = "", string jsonResposta = "")
        {
            return _controleRepository.AtualizaControle(NOME_CONTROLE,
                Controle.Construir(
                    filial, data, possuiErro,
                    jsonEnvio, jsonResposta));
        }
    }
}
