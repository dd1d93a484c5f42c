/*
 * Every 60 seconds, downloads the digital certificates through
 * EvneNex.Util.WS_Download_Certificados when WSLinear is enabled; when it is not, the run fails
 * with MonitorException.
 */
using MideZo.Core.Model;
using LinearMonitorCommons.Model;
using System;
using EvneNex.Model;

namespace MideZo.Modules.Processamentos.WSLinear
{
    public sealed class RecuperaCertificado : Core.Modules.Processamentos.BaseProcessamento
    {
        public override int Id()
        {
            return 69;
        }

        public override string Descricao()
        {
            return "WSLinear - Recupera Certificado Digital";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.WsLinear;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = true;
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = false;
            Intervalo = 60; //igual WSLinear
            // The retry after an error also comes after 60 seconds.
            IntervaloErro = 60;
            PrevisaoExecucao = DateTime.Now;
        }

        public override bool Processar()
        {
            try
            {
                EvneNex.Util.CriarLog($"Iniciando processamento Linear Monitor (${Id()})", "", "", false, false, false, false, TipoLog.LinearProcessamento);

                ConfiguracaoWSLinear wsLinearConfig = new ConfiguracaoWSLinear();
                
                if (wsLinearConfig.Habilitado)
                {
                    // No return value is checked here; only an exception marks the run as failed.
                    EvneNex.Util.WS_Download_Certificados();
                }else
                {
                    throw new LinearMonitorCommons.MonitorException("WSLinear não habilitado.");
                }

            }
            catch (Exception ex)
            {
                throw;
            }

            // Reached only when neither the download nor the enabled check threw.
            return true;
        }
    }
}
