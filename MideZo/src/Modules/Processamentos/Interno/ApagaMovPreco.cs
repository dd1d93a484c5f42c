/*
 * Daily, configurable internal job that deletes old rows from the movpreco table. Processar reads
 * MOVPRECO_DIAS and bounds it. ApagarMovPrecoAntiga then calls MovPreco.ApagarRegistros with that
 * count, but only after BaseModel.TabelaExiste confirms the table exists.
 */
using System;
using MideZo.Core.Modules.Processamentos;
using MideZo.Model;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;

namespace MideZo.Modules.Processamentos.Interno
{
    public sealed class ApagaMovPreco : BaseProcessamento
    {
        public override int Id()
        {
            return 34;
        }

        public override string Descricao()
        {
            return "Apagar MovPreco Antiga";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Interno;
        }

        public override void OnConfigure()
        {
            // Runs after the base defaults, so these values override them.
            base.OnConfigure();
            Habilitado = true;
            Continuo = false;
            Periodicidade = Core.Model.Periodicidade.Diaria;
            Configuravel = true;
            Intervalo = 0;
            IntervaloErro = 0;
        }

        /// <summary>
        /// Either completes and returns true or throws. An absent table becomes an Info
        /// MonitorException carrying Util.NumeroErroParametroDesconfigurado.
        /// </summary>
        private static bool ApagarMovPrecoAntiga(int quantidadeDatas)
        {
            try
            {
                #region [ ApagarMovPrecoAntiga ]
                if (BaseModel.TabelaExiste("movpreco"))
                {
                    MovPreco.ApagarRegistros(quantidadeDatas);
                }
                else
                    throw new MonitorException("Tabela movpreco não existe.", MonitorExceptionEnum.Types.Info, Util.NumeroErroParametroDesconfigurado);
                #endregion [ ApagarMovPrecoAntiga ]
            }
            catch (Exception)
            {
                throw;
            }
            return true;
        }

        public override bool Processar()
        {
            int iQuantidade = Helper.RecuperarParametro<int>("MOVPRECO_DIAS");
            // The fallback here is 60, not 100. A MOVPRECO_DIAS of -5 or 10000 becomes 60, while
            // 45 passes through.
            if (iQuantidade <= 0 || iQuantidade > 9999) iQuantidade = 60;
            return ApagarMovPrecoAntiga(iQuantidade);
        }
    }
}
