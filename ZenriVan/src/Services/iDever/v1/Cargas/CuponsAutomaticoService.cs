/*
 * Exports a branch's iDever coupons in windows of at most one day, from the last saved point up to
 * the moment the run starts. A named control record keeps that point for each branch. The
 * constructor makes sure the record exists, and each exported coupon moves it forward. A failure
 * writes the record back with an error flag, and the next run resumes from wherever it stopped.
 */
#region

using ZenriVan.Enums;
using ZenriVan.Interfaces;
using ZenriVan.Interfaces.iDever;
using ZenriVan.Models;
using System;
using System.Threading.Tasks;

#endregion

namespace ZenriVan.Services.iDever.v1.Cargas
{
    public class CuponsAutomaticoService
    {
        private readonly IExportacaoCupomIdeverService _cuponsService;
        private readonly ICupomRepository _cupomRepository;
        private readonly IControleRepository _controleRepository;
        private const string NOME_CONTROLE = "idever_controle_cuponsdiario";

        public CuponsAutomaticoService(IExportacaoCupomIdeverService cuponsService, IControleRepository controleRepository, ICupomRepository cupomRepository)
        {
            _cuponsService = cuponsService;
            _controleRepository = controleRepository;
            _cupomRepository = cupomRepository;

            _controleRepository.CriarControle(NOME_CONTROLE);
        }


        public async Task<bool> ProcessarExportacaoAutomatica(int filial)
        {
            // The limit is fixed once, so coupons stamped after the run begins are left for the
            // next run.
            DateTime dataLimite = DateTime.Now;

            // With no saved date the run starts at midnight today, so a first run covers only the
            // current day.
            DateTime ultimaDataExportada = _controleRepository.BuscarDataUlitimaExportacaoControle(NOME_CONTROLE, filial) ?? dataLimite.Date;

            try
            {
                DateTime dataFim;
                // Each window starts one second after the previous end. For example, with a start
                // of D-2 10:00 and a limit of D 15:00, the windows are D-2 10:00 to D-1 10:00, D-1
                // 10:00:01 to D 10:00:01, and D 10:00:02 to D 15:00. The next start, 15:00:01,
                // passes the limit and the loop ends.
                for (DateTime dataInicio = ultimaDataExportada; dataInicio <= dataLimite; dataInicio = dataFim.AddSeconds(1))
                {
                    if (dataInicio > dataLimite)
                    {
                        dataInicio = dataLimite;
                    }

                    dataFim = dataInicio.AddDays(1);

                    if (dataFim > dataLimite)
                    {
                        dataFim = dataLimite;
                    }

                    var lote = _cupomRepository.CarregarLote(TipoIntegracao.IDEVER, filial, dataInicio, dataFim);
                    await ProcessarExportacaoAutomaticaLote(lote);
                }

                return true;

            }
            catch (Exception ex)
            {

                // On any failure, the control is written back to the last saved progress (or the date
                // this run started from), with the error flag set and the message and stack trace as the response text.
                DateTime dataProgresso = _controleRepository.BuscarDataUlitimaExportacaoControle(NOME_CONTROLE, filial) ?? ultimaDataExportada;
                AtualizaControle(filial, dataProgresso, true, string.Empty, "Ocorreu um erro inesperado ao carregar o lote: " + ex.Message + " " + ex.StackTrace);

                return false;
            }
        }

        private async Task<bool> ProcessarExportacaoAutomaticaLote(System.Collections.Generic.IEnumerable<Cupom> lote)
        {
            foreach (var cupom in lote)
            {
                await _cuponsService.ProcessarExportacaoManualCupom(cupom, TipoExportacaoDados.ASSINCRONO);
                // Progress is saved after every coupon as that coupon's timestamp plus one second,
                // under the coupon's own store. A failure later in the batch therefore resumes
                // after the last coupon handled, not at the window start.
                AtualizaControle(cupom.Loja, cupom.DataHora.AddSeconds(1), false);
            }

            return true;
        }

        private bool AtualizaControle(int filial, DateTime data, bool possuiErro, string jsonEnvio = "", string jsonResposta = "")
        {
            return _controleRepository.AtualizaControle(NOME_CONTROLE, Controle.Construir(filial, data, possuiErro, jsonEnvio, jsonResposta));
        }
    }
}
