/*
 * Scheduled internal job that asks for the newest available ZenbeZo version, downloads its update
 * file and saves the version record. OnConfigure fixes the schedule, and Processar does the work,
 * returning true when nothing is offered.
 */
using System;
using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using MideZo.Model.AtualizacaoAutomatica;
using LinearMonitorCommons.Model;
using MideZo.Model.Interno;
using System.Linq;
using EvneNex.DB;

namespace MideZo.Modules.Processamentos.ZenbeZo
{
    public sealed class AtualizacaoZenbeZo : BaseProcessamento
    {
        public override int Id() => 93;

        public override string Descricao()
        {
            return "ZenbeZo - Atualização Automática";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Interno;
        }

        /// <summary>
        /// Intervalo is in seconds here: 21600 s is 6 hours, used both after success and after an
        /// error; the first run is set 10 minutes after configuration.
        /// </summary>
        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = true;
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = false;
            Intervalo = 21600;
            IntervaloErro = 21600;
            PrevisaoExecucao = DateTime.Now.AddMinutes(10);
        }

        public override bool Processar()
        {
            try
            {
                var projetos = AtualizacaoRequest.RecuperaVersaoDisponivelZenbeZo(ListaProjetostualizacao.ZenbeZo());
                if (projetos == null) return true;
                if (projetos.Solutions.Count == 0) return true;
                // Only the first offered solution is handled; any others are ignored.
                var atualizacao = projetos.Solutions.First();
                var versao = new ZenbeZoVersao(atualizacao);

                // The download runs before Gravar, so a failed download throws and no version is
                // saved.
                versao.DownloadArquivoAtualizacao(atualizacao.DownloadPath);
                versao.Gravar();
            }
            catch (Exception)
            {
                throw;
            }
            return true;
        }
    }
}
