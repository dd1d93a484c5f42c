/*
 * Base for the e-commerce jobs: it fixes a daily, non-parallel schedule and wraps each run in a
 * guard. Executar holds a PID file for the length of the run and checks the e-commerce parameter.
 * It then calls the subclass's Processar and marks the run done only when that returns true. Every
 * exception becomes a registered failure.
 */
using System;
using System.IO;
using LinearMonitorCommons;
using MideZo.Core;
using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using LinearMonitorCommons.Model;
using Helper = LinearMonitorCommons.Helper;
using MonitorException = LinearMonitorCommons.MonitorException;

namespace MideZo.Modules.Processamentos.Ecommerce
{
    public abstract class BaseEcommerce : BaseProcessamento
    {
        public override bool ExecutaEmParalelo()
        {
            return false;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();

            Habilitado = true;
            Continuo = false;
            Periodicidade = Periodicidade.Diaria;
            Configuravel = true;
            Intervalo = 0;
            IntervaloErro = 86400;
            PrevisaoExecucao = Helper.SetTime(DateTime.Now.AddDays(1), 0, 10, 0);
        }

        public override void Executar(Processamento processamento)
        {
            try
            {
                // File.Create opens the file with FileShare.None and DeleteOnClose. A concurrent
                // run of the same job therefore fails to open it, and the file is deleted when
                // this block ends.
                using (File.Create(Pid.Path(GetType().Name.ToLower(), true), 1, FileOptions.DeleteOnClose))
                {
                    string parametro = "PROD_ECOMMERCE";

                    if (Helper.ParametroExiste("ECOMMERCE_HABILITADO"))
                        parametro = "ECOMMERCE_HABILITADO";

                    if (Helper.RecuperarParametro<int>(parametro) != 2)
                        throw new MonitorException($"Parâmetro {parametro} diferente de 2", MonitorExceptionEnum.Types.Alerta);

                    if (Processar())
                        processamento.Atualiza();
                }
            }
            catch (Exception ex)
            {
                processamento.RegistraFalha(ex);
            }
        }
    }
}
