/*
 * Runs the WSLinear job that sends XML files to the GED store. Every run first writes a start log
 * entry that includes the job Id. It then builds a ConfiguracaoWSLinear and calls
 * MonitorNFCe.Enviar_XMLs_GED only when that configuration reports Habilitado. Otherwise it throws
 * a MonitorException. The job starts disabled, is first due at configuration time, and uses 7200
 * seconds (2 hours) both as its interval and as its interval after errors.
 */
using System;
using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using DorveTo.Model;
using EvneNex.Model;
using LinearWsUtil = EvneNex.Util;

namespace MideZo.Modules.Processamentos.WSLinear
{
    public sealed class TransmiteArquivoGed : BaseProcessamento
    {
        public override int Id()
        {
            return 71;
        }

        public override string Descricao()
        {
            return "WSLinear - Transmissão de arquivos para o Guardador de XML (GED)";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.WsLinear;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = false;
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = false;
            Intervalo = 7200;
            IntervaloErro = 7200;
            // Due immediately, unlike jobs that set a delayed first run.
            PrevisaoExecucao = DateTime.Now;
        }

        public override bool Processar()
        {
            try
            {
                // Logged before the enabled check, so even runs that end in the exception below
                // leave a start entry. With Id 71, the message reads "Iniciando processamento
                // Linear Monitor ($71)", because the $ is literal text in the format string.
                LinearWsUtil.CriarLog(string.Format("Iniciando processamento Linear Monitor (${0})", Id()),
                                      string.Empty, string.Empty, false, false, false, false);

                // A new instance is built on every run, and its Habilitado alone decides whether
                // files are sent.
                var configuracao = new ConfiguracaoWSLinear();

                if (configuracao.Habilitado)
                {
                    MonitorNFCe.Enviar_XMLs_GED();
                }
                else
                {
                    // Raised as an error-type MonitorException, so a disabled WSLinear run ends in
                    // failure, not success.
                    throw new MonitorException("WSLinear não habilitado.", MonitorExceptionEnum.Types.Erro);
                }

                return true;
            }
            catch (Exception)
            {
                // Rethrown unchanged to the caller.
                throw;
            }
        }
    }
}
