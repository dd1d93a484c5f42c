/*
 * Scheduled job that starts disabled and can be configured, repeating every 43200 seconds. It
 * calls the stored procedure sm_Proc_Executa_Rotinas_Napp. Processar first asks
 * Util.ExisteProcedure whether the procedure exists and runs Migration.CriarTriggers when it does
 * not, then issues the call.
 */
using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using EvneNex.DB;
using DBHelper = EvneNex.DB.DBHelper;

namespace MideZo.Modules.Processamentos.NAPP
{
    public sealed class ProcessaVendas : BaseProcessamento
    {
        public override string Descricao()
        {
            return "Integração NAPP - Apurar Vendas";
        }
        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Interno;
        }
        public override int Id()
        {
            return 72;
        }
        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = false;
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = true;
            Intervalo = 43200; // Executar 2x ao dia
            IntervaloErro = 43200;
            // The first run is set for the moment of configuration rather than a later time of
            // day.
            PrevisaoExecucao = System.DateTime.Now;
        }
        public override bool Processar()
        {
            try
            {
                if (Util.ExisteProcedure("sm_Proc_Executa_Rotinas_Napp") == false)
                {
                    Migration.CriarTriggers();
                }
                // Any failure from the existence check, the migration or the call leaves through
                // the rethrow below, and true is returned only after the call completes.
                DBHelper.ExecutaInstrucaoSQL("call sm_Proc_Executa_Rotinas_Napp();");
                return true;
            }
            catch
            {
                throw;
            }
        }     
    }
}
