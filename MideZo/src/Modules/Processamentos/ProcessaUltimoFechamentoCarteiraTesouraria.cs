/*
 * Once a day, calls AtualizaUltimoFechamento on each Carteira returned by
 * Carteira.ParaFechamentoAutomatico, one after another, and rethrows any failure.
 */
using MideZo.Core.Model;
using MideZo.Model;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;

namespace MideZo.Modules.Processamentos
{
    public sealed class ProcessaUltimoFechamentoCarteiraTesouraria : Core.Modules.Processamentos.BaseProcessamento
    {
        public override int Id()
        {
            return 15;
        }

        public override string Descricao()
        {
            return "Processa Último Fechamento Carteira Tesouraria";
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
            Periodicidade = Periodicidade.Diaria;
            Configuravel = true;
            Intervalo = 0;
            IntervaloErro = 0;
            // The first run is set for the next day through SetTime with the time arguments 1, 0,
            // 0.
            PrevisaoExecucao = LinearMonitorCommons.Helper.SetTime(DateTime.Now.AddDays(1), 1, 0, 0);
        }

        public override bool Processar()
        {
            try
            {
                IEnumerable<Carteira> carteiras = Carteira.ParaFechamentoAutomatico();
                foreach (var item in carteiras)
                {
                    // Portfolios are handled in sequence; an exception stops the loop and is
                    // rethrown, so the remaining ones wait for a later run.
                    item.AtualizaUltimoFechamento();
                }
                
                return true;
            }
            catch (Exception ex)
            {
                throw;
            }
        }
    }
}
