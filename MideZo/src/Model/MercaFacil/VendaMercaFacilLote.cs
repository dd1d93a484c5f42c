/*
 * Runs the batch export of sales to MercaFacil. It first clears url, json and mensagem_retorno on
 * code-200 rows older than five days in both mercafacil_logs_http and mercafacil_logs_venda,
 * keeping the rows but dropping their payloads. If MercaFacil is configured for the integration's
 * store, it then sends sales through VendaMercaFacil.EnviarVendaLote, either as a history resend
 * or for the current day.
 */
using ZenriVan.DatabaseLoggers;
using MideZo.Interfaces.Mercafacil;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;

namespace MideZo.Model.MercaFacil
{
    class VendaMercaFacilLote : IExportacaoVendaLoteService
    {
        public bool Exportar(Integracao integracao, MelroNiaMonitorRealTimeLogger realTimeLogger)
        {
            DateTime dataExclusao = DateTime.Now.AddDays(-5);
            BaseModel.ExecutaQuery($"update mercafacil_logs_http SET mercafacil_logs_http.url = '', mercafacil_logs_http.json = '', mercafacil_logs_http.mensagem_retorno = '' WHERE mercafacil_logs_http.codigo_retorno = 200 AND DATA_REQUISICAO < '{dataExclusao.ToString("yyyy-MM-dd")}';");

            dataExclusao = DateTime.Now.AddDays(-5);
            BaseModel.ExecutaQuery($"update mercafacil_logs_venda SET mercafacil_logs_venda.url = '', mercafacil_logs_venda.json = '', mercafacil_logs_venda.mensagem_retorno = '' WHERE mercafacil_logs_venda.codigo_retorno = 200 AND DATA_REQUISICAO < '{dataExclusao.ToString("yyyy-MM-dd")}';");

            if (Integracao.MercaFacilConfigurado(integracao.Filial))
            {
                // A numeric Observacao asks for a one-off history send. For example, "30" sends
                // the last 30 days with an empty store list. On success Observacao is overwritten
                // with text, so the next run takes the daily branch.
                if (Int32.TryParse(integracao.Observacao, out int diasEnvio))
                {
                    int diasVoltar = Int32.Parse(integracao.Observacao);
                    List<string> lojas = new List<string>();
                    DateTime dtIni = DateTime.Now.AddDays(-diasVoltar);
                    DateTime dtFin = DateTime.Now;
                    string condicao = $" and me.data between '{LinearMonitorCommons.Helper.FormataData(dtIni)}' and '{LinearMonitorCommons.Helper.FormataData(dtFin)}'";

                    if (VendaMercaFacil.EnviarVendaLote(lojas, dtIni, dtFin, condicao))
                    {
                        integracao.Observacao = "Enviado de Historico de Vendas com Sucesso";
                        integracao.Gravar();
                    }
                }
                else
                {
                    // Otherwise only this integration's store is sent, with both bounds set to
                    // now.
                    List<string> lojas = new List<string>();
                    lojas.Add(integracao.Filial.ToString());
                    DateTime dtIni = DateTime.Now;
                    DateTime dtFin = DateTime.Now;
                    string condicao = $" and me.data between '{LinearMonitorCommons.Helper.FormataData(dtIni)}' and '{LinearMonitorCommons.Helper.FormataData(dtFin)}'";
                    VendaMercaFacil.EnviarVendaLote(lojas, dtIni, dtFin, condicao);
                }
            }
            // Returns true whatever the purge or the send produced.
            return true;
        }
    }
}
