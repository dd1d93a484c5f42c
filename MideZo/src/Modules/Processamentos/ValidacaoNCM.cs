/*
 * Non-configurable maintenance job that runs the NCM check of PainelAnaliseNFCe, built with the
 * current time and 0, and then reports success.
 */
using MideZo.Core.Modules.Processamentos;
using MideZo.Model;
using LinearMonitorCommons.Model;
using System;
using DorveTo.Model.AnaliseNFCe;

namespace MideZo.Modules.Processamentos
{
    public sealed class ValidacaoNCM : BaseProcessamento
    {
        public override int Id()
        {
            return 131;
        }

        public override string Descricao()
        {
            return "DorvaTro - Validação Fiscal de Produtos";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Manutencao;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();

            Habilitado = true;
            Continuo = false;
            // Repeats on a Segundos periodicity with Intervalo 43200 and IntervaloErro 100. The
            // first run is today's date passed to SetTime with 0, 10, 0.
            Periodicidade = Core.Model.Periodicidade.Segundos;
            Configuravel = false;
            Intervalo = 43200;
            IntervaloErro = 100;
            PrevisaoExecucao = LinearMonitorCommons.Helper.SetTime(DateTime.Today, 0, 10, 0);
        }

        public override bool Processar()
        {
            // Every argument is its type's default value. Exceptions are not caught here and reach
            // the caller.
            new PainelAnaliseNFCe(DateTime.Now, 0).ProcessarNCM(default(mGlobal), default(int), default(DateTime));
            return true;
        }
    }
}
