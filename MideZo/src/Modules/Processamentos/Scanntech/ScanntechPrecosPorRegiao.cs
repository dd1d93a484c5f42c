/*
 * Runs the Scanntech regional price API import through IScanntechPrecosPorRegiaoService. Executar
 * loads config 0 into a field and checks that the price API is enabled there. It also checks that
 * this job's own stored record is enabled. It then decides from the system date and the last run
 * whether to call Processar, which blocks until the async service finishes. Processar reads the
 * config field that Executar sets, so it relies on Executar running first.
 */
using MideZo.Core.Modules.Processamentos;
using MideZo.Interfaces.Scanntech;
using MideZo.Model.Scanntech;
using MideZo.Services.Scanntech;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
using System.Linq;
using System.Threading.Tasks;

namespace MideZo.Modules.Processamentos.Scanntech
{
    public sealed class ScanntechPrecosPorRegiao : BaseProcessamento
    {
        private ScanntechConfig scanntechConfig;
        private readonly IScanntechPrecosPorRegiaoService _scanntechPrecosPorRegiaoService;

        public override int Id() { return 140; }

        public override string Descricao()
        {
            return "Scanntech Api Preços";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Scanntech;
        }

        public ScanntechPrecosPorRegiao():base()
        {
            // The service is created once per instance and reused on every run.
            _scanntechPrecosPorRegiaoService = new ScanntechPrecosPorRegiaoService();
        }

        public override void OnConfigure()
        {
            base.OnConfigure();

            Habilitado = true;
            Continuo = false;
            Periodicidade = MideZo.Core.Model.Periodicidade.Diaria;
            Configuravel = true;

            Intervalo = 0;
            IntervaloErro = 0;

            // The first run is due immediately after configuration.
            PrevisaoExecucao = DateTime.Now;
        }

        public override void Executar(MideZo.Core.Model.Processamento processamento)
        {
            try
            {
                scanntechConfig = new ScanntechConfig(0);

                if (scanntechConfig == null)
                    throw new Exception("Não existe uma configuração da Scanntech cadastrada na tabela scanntech_config. Realize a configuração: Utilitários -> Integrações -> Scanntech Configurações");

                if (scanntechConfig.ApiPrecosHabilitado == 0)
                    throw new Exception("API de Preços desabilitada no cadastro da Scanntech. Habilite a API no menu de configuração: Utilitários -> Integrações -> Scanntech Configurações");

                // The job's stored settings, looked up by Id 140, supply the enabled flag, the
                // last run date and the error flag used below.
                var processamentoConfig = MideZo.Core.Model.Processamento.RecuperarProcessamentos(Id()).FirstOrDefault();

                if (!processamentoConfig.Habilitado)
                    throw new Exception("Processamento desabilitado");

                DateTime dataAtual = Helper.DataSistema().Date;

                //Executa no sábado, data em que o portal da Scanntech envia o arquivo, além de a cada 7 dias ou caso a última execução tenha falhado
                if (dataAtual.DayOfWeek == DayOfWeek.Saturday || processamentoConfig.DataUltimaExecucao == null || ((dataAtual - processamentoConfig.DataUltimaExecucao.Value.Date).TotalDays >= 7 || processamentoConfig.PossuiErro))
                {
                    if (Processar())
                        processamento?.Atualiza();
                }
            }
            catch (Exception err)
            {
                processamento?.RegistraFalha(err);
            }
        }

        public override bool Processar()
        {
            // Task.Run with GetAwaiter().GetResult() waits synchronously for the async service. An
            // exception from the service surfaces here unwrapped and reaches Executar's catch,
            // where it is registered as a failure.
            Task.Run(async () =>
            {
                await _scanntechPrecosPorRegiaoService.ProcessarScanntechPrecosPorRegiaoAsync(scanntechConfig);
            }).GetAwaiter().GetResult();

            // This point is reached only when the service finished without an exception.
            return true;
        }
    }
}
