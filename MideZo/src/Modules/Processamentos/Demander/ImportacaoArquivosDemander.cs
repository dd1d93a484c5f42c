/*
 * Runs the Demander file import by handing the work to a COM component. Processar calls
 * ImportarArquivoDemander, which creates the object by ProgID and invokes its import method
 * late-bound. The other members only identify the job and set its schedule. No data passes through
 * this class, and any COM failure propagates to the scheduler.
 */
using System;
using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using LinearMonitorCommons.Model;
using Helper = LinearMonitorCommons.Helper;

namespace MideZo.Modules.Processamentos.Demander
{
    /// <summary>
    /// Classe processamento 
    /// </summary>
    public sealed class ImportacaoArquivosDemander : BaseProcessamento
    {
        /// <summary>
        /// Recupera o número identificador do processamento
        /// </summary>
        /// <returns></returns>
        public override int Id()
        {
            return 101;
        }

        /// <summary>
        /// Recupera a descrição do processamento
        /// </summary>
        /// <returns></returns>
        public override string Descricao()
        {
            return "Demander - Importação de Arquivos";
        }

        /// <summary>
        /// Recupera o grupo de processamento correspondente
        /// </summary>
        /// <returns></returns>
        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Demander;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();

            Habilitado = true;
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = true;
            // 30 * 60 = 1800 is used for both the normal interval and the error interval.
            Intervalo = 30 * 60;
            IntervaloErro = 30 * 60;
            PrevisaoExecucao = Helper.SetTime(DateTime.Now.AddDays(1), 1, 0, 0);
        }

        /// <summary>
        /// Processamento
        /// </summary>
        /// <returns></returns>
        public override bool Processar()
        {
            try
            {
                ImportarArquivoDemander();

                return true;
            }
            catch
            {
                throw;
            }
        }

        private bool ImportarArquivoDemander()
        {
            try
            {
                // CreateObject resolves the ProgID at run time, so the COM class must be
                // registered on the machine or this line throws.
                dynamic linearUtil = Microsoft.VisualBasic.Interaction.CreateObject("Linearlib.clsLinear");

                // The call is late-bound through dynamic, so a missing or renamed method fails
                // only here, at run time.
                linearUtil.Demander_Importa_VendaDAV();

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
