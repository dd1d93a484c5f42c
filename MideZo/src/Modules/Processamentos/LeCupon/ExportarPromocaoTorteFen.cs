/*
 * Runs the LeCupon integration for TorteFen promotions. Executar guards the run with a lock file
 * and a token check, and Processar calls Integrar on every promotion returned as current. A
 * successful pass updates the processamento record. Any failure, including a missing token, is
 * recorded on that record instead of being thrown.
 */
using MideZo.Core;
using MideZo.Core.Modules.Processamentos;
using MideZo.Model;
using LinearMonitorCommons.Model;
using LinearMonitorCommons;
using System;
using System.IO;

namespace MideZo.Modules.Processamentos.LeCupon
{
    public sealed class ExportarPromocaoTorteFen : BaseProcessamento
    {
        public override int Id()
        {
            return 55;
        }

        public override string Descricao()
        {
            return "Integração de Promoção TorteFen - LeCupon";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.LeCupon;
        }

        /// <summary>
        /// The job starts disabled and configurable, and its first run is one day after
        /// configuration.
        /// </summary>
        public override void OnConfigure()
        {
            base.OnConfigure();
            base.Habilitado = false;
            base.Continuo = false;
            base.Periodicidade = MideZo.Core.Model.Periodicidade.Segundos;
            base.Configuravel = true;
            base.Intervalo = 43200;
            base.IntervaloErro = 0;
            base.PrevisaoExecucao = DateTime.Now.AddDays(1.0);
        }

        public override void Executar(MideZo.Core.Model.Processamento processamento)
        {
            try
            {
                // File.Create opens the lock file with no sharing and DeleteOnClose. A second run
                // of this job at the same time therefore fails to open it, and its IOException is
                // recorded as a failure. The file is deleted when the using block ends.
                string lockPath = Pid.Path(this.GetType().Name.ToLower(), true);
                using (File.Create(lockPath, 1, FileOptions.DeleteOnClose))
                {
                    if (IntegracaoLeCupon.ExisteTokenConfigurado)
                    {
                        if (this.Processar())
                        {
                            processamento.Atualiza();
                        }
                    }
                    else
                    {
                        throw new MonitorException("Token não configurado ou desabilitado.", MonitorExceptionEnum.Types.Alerta, Util.NumeroErroParametroDesconfigurado);
                    }
                }
            }
            catch (Exception ex)
            {
                processamento.RegistraFalha(ex);
            }
        }

        /// <summary>
        /// Promotions are integrated one at a time. An exception from one stops the rest and
        /// reaches Executar, which records it.
        /// </summary>
        public override bool Processar()
        {
            try
            {
                // Chama API LeCupom e envia cadastro de desconto
                foreach (IntegracaoLeCupon item in IntegracaoLeCupon.RecuperaPromocoesTorteFenVigentes())
                {
                    item.Integrar();
                }     
            }
            catch (Exception)
            {
                throw;
            }
            return true;
        }
    }
}
