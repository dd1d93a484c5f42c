using System;
using MideZo.Model;
using LinearMonitorCommons.Model;
using LinearMonitorCommons;
using Helper = LinearMonitorCommons.Helper;
using MideZo.Core.Model;
using MonitorException = LinearMonitorCommons.MonitorException;

namespace MideZo.Modules.Processamentos.Fechamento
{
    /// <summary>
    /// Classe processamento de contas a pagar ppendente
    /// </summary>
    public sealed class ProcessarPagarPendente : BaseFechamento
    {
        /// <summary>
        /// Recupera o número identificador do processamento
        /// </summary>
        /// <returns></returns>
        public override int Id()
        {
            return 82;
        }

        /// <summary>
        /// Recupera a descrição do processamento
        /// </summary>
        /// <returns></returns>
        public override string Descricao()
        {
            return "Processa Pagar Pendente";
        }

        /// <summary>
        /// Recupera o grupo de processamento correspondente
        /// </summary>
        /// <returns></returns>
        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.FechamentoDiario;
        }

        /// <summary>
        /// Runs daily; the first run is placed on the next day via Helper.SetTime.
        /// </summary>
        public override void OnConfigure()
        {
            base.OnConfigure();

            Habilitado = true;
            Continuo = false;
            Periodicidade = Periodicidade.Diaria;
            Configuravel = true;
            Intervalo = 0;
            IntervaloErro = 0;
            PrevisaoExecucao = Helper.SetTime(DateTime.Now.AddDays(1), 1, 0, 0);
        }

        /// <summary>
        /// Processamento de contas a pagar pendente
        /// </summary>
        /// <returns></returns>
        public override bool Processar()
        {
            try
            {
                int qtdDias = Helper.RecuperarParametro<int>("FIN_MAXIMO_DIAS_BAIXA");

                // A value of 0 disables the job with a warning.
                if (qtdDias == 0)
                    throw new MonitorException("Parâmetro FIN_MAXIMO_DIAS_BAIXA igual a 0", MonitorExceptionEnum.Types.Alerta);

                //pendente = 0 => pendente "false", significa, que está baixado o titulo.
                string query = "fn2_pendente = 0 and fn2_dtbaixa is null and fn2_venc < '";

                DateTime dataHora = LinearMonitorCommons.Helper.DataSistema();

                //subtrair a quantidade de dias parametrizada da data atual
                dataHora = dataHora.AddDays(qtdDias * -1);

                //utilizar a data truncada (somente dia, mes e ano) 
                dataHora = dataHora.Date;

                // The hyphens are literal, so the text does not depend on the current culture.
                string dataStr = dataHora.ToString("yyyy-MM-dd");

                ContasPagar[] titulos = ContasPagar.ExecutarBusca(query + dataStr + "'").ToArray();

                foreach (ContasPagar titulo in titulos)
                {
                    // The flag is changed in memory, and AtualizarTituloPendente then persists it
                    // for each title in turn.
                    titulo.Pendente = true;
                    titulo.AtualizarTituloPendente();
                }

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
