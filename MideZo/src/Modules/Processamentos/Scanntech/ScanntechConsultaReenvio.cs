/*
 * Daily job that asks Scanntech to resend sales and then closings, using config 0. Executar gates
 * on the SCANNTECH_HABILITADO parameter and runs Processar. It marks the processamento updated on
 * success and records any exception as that processamento's failure.
 */
using System;
using MideZo.Core.Modules.Processamentos;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using MideZo.Model.Scanntech;

namespace MideZo.Modules.Processamentos.Scanntech
{
    public sealed class ScanntechConsultaReenvio : BaseProcessamento
    {
        public override int Id() { return 141; }

        public override string Descricao() { return "Integração Scanntech - Reenvio Vendas/Fechamentos"; }

        public override GrupoProcessamento Grupo() { return GrupoProcessamento.Scanntech; }

        public override bool ExecutaEmParalelo() { return true; }

        public override void OnConfigure()
        {
            base.OnConfigure();

            Habilitado = true;
            Continuo = false;
            Periodicidade = MideZo.Core.Model.Periodicidade.Diaria;
            Configuravel = false;

            Intervalo = 0;
            IntervaloErro = 0;

            // The first run is scheduled for 09:00 on the following day.
            PrevisaoExecucao = Helper.SetTime(DateTime.Now.AddDays(1), 09, 0, 0);
        }

        public override void Executar(MideZo.Core.Model.Processamento processamento)
        {
            try
            {
                int scanHabilitado = Helper.RecuperarParametro<int>("SCANNTECH_HABILITADO");

                if (scanHabilitado == 0)
                    throw new MonitorException($"Parâmetro SCANNTECH_HABILITADO = {scanHabilitado}");

                if (this.Processar())
                    processamento.Atualiza();
            }
            catch (Exception err)
            {
                // The failure is recorded only when a processamento was passed in.
                processamento?.RegistraFalha(err);
            }
        }

        public override bool Processar()
        {
            try
            {
                ScanntechConfig config = new ScanntechConfig(0);

                ScanntechVendaGetReenvio reenvio = new ScanntechVendaGetReenvio();
                // Sales are resent before closings, and an exception in the sales resend skips the
                // closing resend.
                reenvio.ReenvioVendas(config);
                reenvio.ReenvioFechamento(config);

                return true;
            }
            catch (Exception er)
            {
                throw er;
            }
        }
    }
}
