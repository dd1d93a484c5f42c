/*
 * Pushes the typing status of cotações to SGWeb. Executar applies the same lock file,
 * COTACAO_DIGITACAO_WEB flag and login configuration checks as the price job, then calls
 * Processar. Processar reads queue entries of type status_cotacao, rebuilds each Cotacao from the
 * entry's JSON and asks it to update its typing status with that entry. Entries whose cotação code
 * and company still have a pending integration, according to FilaSGWeb.ExisteIntegracaoPendente,
 * are skipped in that run.
 */
using System;
using System.IO;
using System.Reflection;

using EvneNex.DB;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;

using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using MideZo.Model.SGWeb.Cotacao;

namespace MideZo.Modules.Processamentos.SGWeb.CotacaoWeb
{
    /// <summary>
    /// Processamento que dispara a integração de atualização de status de digitação das cotações 
    /// existentes no SGWeb (integração unidirecional do SG2 para SGWeb)
    /// </summary>
    public sealed class AtualizarStatusDigitacaoWeb : BaseProcessamento
    {
        /// <summary>
        /// Código identificador único do processamento
        /// </summary>
        /// <returns>Código identificador único do processamento</returns>
        public override int Id()
        {
            return 50;
        }

        /// <summary>
        /// Descrição do processamento
        /// </summary>
        /// <returns>Descrição resumida do processamento</returns>
        public override string Descricao()
        {
            return "Integração Status Digitação Web - Cotação SGWeb";
        }
        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.SGWeb;
        }

        /// <summary>
        /// Configurações para primeira execução
        /// </summary>
        public override void OnConfigure()
        {
            this.Habilitado = true;
            this.Continuo = false;
            this.Periodicidade = Periodicidade.Segundos;
            this.Configuravel = true;
            // Intervalo is 10 here against 60 in the price job, with the same seconds periodicity
            // and a first run one day later.
            this.Intervalo = 10;
            this.IntervaloErro = 0;
            this.PrevisaoExecucao = DateTime.Now.AddDays(1);

            this.DependenciaDorvaTro = true;
            this.VersaoDorvaTro = 18_09_00;
        }

        public override void Executar(Processamento processamento)
        {
            try
            {
                // The unshared DeleteOnClose file blocks a concurrent run of this job; the file is
                // removed when the using block ends.
                using (File.Create(MideZo.Core.Pid.Path(this.GetType().Name.ToLower(), true), 1, FileOptions.DeleteOnClose))
                {
                    // Any value other than 1 stops the run with an Alerta that is recorded as a
                    // failure.
                    if (LinearMonitorCommons.Helper.RecuperarParametro<int>("COTACAO_DIGITACAO_WEB") == 1)
                    {
                        if (Cotacao.ExisteConfiguracao())
                        {
                            if (Processar())
                                processamento.Atualiza();
                        }
                        else
                        {
                            throw new MonitorException(@"{""mensagem"": ""Dados para login na integração com o ErpLinear não configurados.""}",
                                   MonitorExceptionEnum.Types.Alerta,
                                   Util.NumeroErroDadosIntegracaoDesconfigurado);
                        }
                    }
                    else
                    {
                        throw new MonitorException(@"Parâmetro COTACAO_DIGITACAO_WEB = 0",
                                    MonitorExceptionEnum.Types.Alerta,
                                    Util.NumeroErroParametroDesconfigurado);
                    }
                }
            }
            catch (Exception ex)
            {
                // Configuration alerts and errors rethrown by Processar are all recorded here
                // instead of propagating.
                processamento.RegistraFalha(ex);
            }
        }

        /// <summary>
        /// Instânciar a geração das integrações com base no código de status
        /// </summary>
        public override bool Processar()
        {
            try
            {
                // The queue key status_cotacao selects which pending entries this job handles.
                foreach (FilaSGWeb statusCotacao in FilaSGWeb.IntegracoesPendentes("status_cotacao"))
                {
                    // The check uses the entry's cotação code and company together, so an entry
                    // for the same code under another company is not affected.
                    if (!FilaSGWeb.ExisteIntegracaoPendente(statusCotacao.CotacaoCodigo, statusCotacao.CotacaoEmpresa))
                    {
                        // The Cotacao is built only from the stored JSON, and the queue entry
                        // itself is passed on to AtualizarStatusDigitacaoWeb.
                        Cotacao cotacao = BaseModel.DeserializeJSon<Cotacao>(statusCotacao.Json);
                        cotacao.AtualizarStatusDigitacaoWeb(statusCotacao);
                    }
                }
            }
            catch (Exception ex)
            {
                // The error is logged here and rethrown so that Executar records it as a failure.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
            return true;
        }
    }
}
