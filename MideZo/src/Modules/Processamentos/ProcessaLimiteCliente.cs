/*
 * Daily job that recalculates customer credit limits in cg1 from their income, using the
 * percentage in CLI_LIMITE_AUTO. One update covers every row, and rows without a positive
 * cg1_renda keep their current limits.
 */
using MideZo.Core.Modules.Processamentos;
using MideZo.Model;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;

namespace MideZo.Modules.Processamentos
{
    public sealed class ProcessaLimiteCliente : BaseProcessamento
    {
        public override int Id()
        {
            return 13;
        }

        public override string Descricao()
        {
            return "Processa Limite Clientes";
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
            Periodicidade = Core.Model.Periodicidade.Diaria;
            Configuravel = true;
            Intervalo = 0;
            IntervaloErro = 0;
            PrevisaoExecucao = Helper.SetTime(DateTime.Now.AddDays(1), 1, 0, 0);
        }

        public override bool Processar()
        {
            try
            {
                string stPercentual = Helper.RecuperarParametro<string>("CLI_LIMITE_AUTO");
                // Convert.ToDecimal returns 0 for a null parameter, which leads to the exception
                // below; non-numeric text throws a conversion error instead.
                if (Convert.ToDecimal(stPercentual) > 0)
                {

                    // The percentage is reformatted through Campo and ValorFormatado before it is
                    // placed in the SQL text.
                    stPercentual = BaseModel.ValorFormatado(new Campo("", stPercentual, "Decimal"));

                    // Example with income 3000 and 30 percent. When cg1_limiteseparado is 0 or
                    // null, cg1_limite becomes 900.00 and cg1_limite2 becomes 0. Otherwise the
                    // percentage is halved, giving 450.00 and 450.000, because limite is rounded
                    // to 2 places and limite2 to 3.
                    BaseModel.ExecutaQuery(
                          ""
                        + "update cg1 "
                        + "set cg1_limite= if(((cg1.cg1_renda is not null) and (cg1.cg1_renda > 0)) ,"
                        + "ROUND(IFNULL(cg1_renda,0) * (" + stPercentual + " / IF(IFNULL(cg1_limiteseparado,0)=0,1,2)) / 100,2) , cg1_limite)"
                        + " ,cg1_limite2= if(((cg1.cg1_renda is not null) and (cg1.cg1_renda > 0)) ,"
                        + "ROUND(IF (IFNULL(cg1_limiteseparado,0)=0,0, IFNULL(cg1_renda,0) * (" + stPercentual + " / IF(cg1_limiteseparado=0,1,2)) / 100),3), cg1_limite2)");
                    return true;
                }
                throw new MonitorException("Parâmetro CLI_LIMITE_AUTO = " + stPercentual);
            }
            catch (Exception)
            {
                throw;
            }
        }

    }
}
