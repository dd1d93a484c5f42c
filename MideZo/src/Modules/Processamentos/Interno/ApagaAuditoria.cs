/*
 * Daily internal job that deletes old rows from the auditoria table. OnConfigure makes it enabled,
 * non-continuous and configurable, with a daily period. Processar reads the AUDITORIA_DIAS
 * parameter, bounds it, and hands it to Auditoria.ApagarRegistros, but only after
 * BaseModel.TabelaExiste confirms the table is there.
 */
using System;
using MideZo.Core.Modules.Processamentos;
using MideZo.Model;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;

namespace MideZo.Modules.Processamentos.Interno
{
    public sealed class ApagaAuditoria : BaseProcessamento
    {
        public override int Id()
        {
            return 33;
        }

        public override string Descricao()
        {
            return "Apagar Auditoria Antiga";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Interno;
        }

        public override void OnConfigure()
        {
            // The base defaults are applied first, so the assignments below replace them.
            base.OnConfigure();
            Habilitado = true;
            Continuo = false;
            Periodicidade = Core.Model.Periodicidade.Diaria;
            Configuravel = true;
            Intervalo = 0;
            IntervaloErro = 0;
        }

        /// <summary>
        /// Returns true whenever the delete call completes. A missing table raises an Info
        /// MonitorException instead, so this method never returns false.
        /// </summary>
        private static bool ApagarAuditoriaAntiga(int quantidadeDatas)
        {
            try
            {
                #region [ ApagarAuditoriaAntiga ]
                if (BaseModel.TabelaExiste("auditoria"))
                {
                    Auditoria.ApagarRegistros(quantidadeDatas);
                }
                else
                    throw new MonitorException("Tabela auditoria não existe.", MonitorExceptionEnum.Types.Info, Util.NumeroErroParametroDesconfigurado);
                #endregion [ ApagarAuditoriaAntiga ]
            }
            catch (Exception)
            {
                throw;
            }
            return true;
        }

        public override bool Processar()
        {
            int quantidadeAuditoria = Helper.RecuperarParametro<int>("AUDITORIA_DIAS");
            // Values outside 1..9999 fall back to 100. For example, a parameter of 0 or 12000
            // becomes 100, while 30 is passed on unchanged.
            if (quantidadeAuditoria <= 0 || quantidadeAuditoria > 9999) quantidadeAuditoria = 100;
            return ApagarAuditoriaAntiga(quantidadeAuditoria);
        }
    }
}
