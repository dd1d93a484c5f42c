/*
 * Daily job, disabled by default, that sends each day's sales to Scudra and records the outcome
 * per day in vendas_enviadas_scudra. Processar builds the list of days after the last recorded
 * one, checks that Scudra login settings exist, and hands the list to EnviarVendas. For each day,
 * EnviarVendas loads the sales of every company and sends them in batches of 250. It then records
 * the day as sent, or as failed with its message if an exception escapes. The next run starts
 * after the latest recorded day, so days recorded earlier are not sent again.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using MideZo.Core.Modules.Processamentos;
using MideZo.Model.Scudra.Venda;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using EvneNex.DB;

namespace MideZo.Modules.Processamentos.Scudra
{
    public sealed class ExportaVendaDiaria : BaseProcessamento {

        public override int Id() { return 60; }
        public override string Descricao() { return "Integração de Vendas - Scudra"; }
        public override GrupoProcessamento Grupo() { return GrupoProcessamento.Scudra; }

        public override void OnConfigure()
        {
            base.OnConfigure();

            Habilitado = false;
            Continuo = false;
            Periodicidade = MideZo.Core.Model.Periodicidade.Diaria;
            Configuravel = true;

            Intervalo = 0;
            IntervaloErro = 0;

            PrevisaoExecucao = DateTime.Now.AddDays(1);
        }

        public override bool Processar()
        {
            try
            {
                // The days are computed before the configuration check. When login data is
                // missing, that check throws a MonitorException with a JSON message and the Util
                // error number.
                var datas = RecuperaDatasParaEnvioDeVenda();

                if (Model.Scudra.Autenticacao.TokenBody.ExisteConfiguracao())
                {
                    EnviarVendas(datas);
                }
                else
                    throw new MonitorException(@"{""mensagem"": ""Dados para login na integração com a SCUDRA não configurados.""}", MonitorExceptionEnum.Types.Erro, Util.NumeroErroDadosIntegracaoDesconfigurado);
            }
            catch (Exception)
            {
                throw;
            }

            return true;
        }

        private void RegistrarEnvioVenda(DateTime data, bool enviadoComSucesso, string mensagemErro)
        {
            try
            {
                // Backslashes and single quotes are doubled so the message fits inside the quoted
                // SQL literal; a null message stays null.
                string mensagemSegura = mensagemErro?.Replace("\\", "\\\\").Replace("'", "''");
                BaseModel.ExecutaQuery("REPLACE INTO vendas_enviadas_scudra (data_das_vendas, enviado_com_sucesso, mensagem_erro) VALUES('{0}', {1}, '{2}')".F(Helper.FormataData(data), enviadoComSucesso, mensagemSegura));
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Records the day with an empty error message.
        /// </summary>
        private void RegistrarEnvioVenda(DateTime data, bool enviadoComSucesso)
        {
            try
            {
                RegistrarEnvioVenda(data, enviadoComSucesso, "");
            }
            catch (Exception)
            {
                throw;
            }
        }

        private List<DateTime> RecuperaDatasParaEnvioDeVenda()
        {
            try
            {
                var datas = new List<DateTime>();

                // Example: last recorded day the 7th and now the 10th at 14:00. The list starts at
                // the 8th and holds the 8th and the 9th, since the 10th is not before the 9th at
                // 14:00. With no recorded day the start is the current time itself, which is not
                // before yesterday, so the list is empty.
                var data = RecuperaUltimaVendaEnviada().AddDays(1);
                while (data < DateTime.Now.AddDays(-1))
                {
                    datas.Add(data);
                    data = data.AddDays(1);
                }

                return datas;
            }
            catch (Exception)
            {
                throw;
            }
        }

        private DateTime RecuperaUltimaVendaEnviada()
        {
            try
            {
                // Takes the latest recorded day whether its send succeeded or failed.
                var sql = @"select data_das_vendas from vendas_enviadas_scudra order by data_das_vendas desc limit 1";
                {
                    using (var conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                    using (var reader = DBHelper.RecuperaReader(sql, conn))
                    {
                        if (reader.Read())
                            return reader.GetDateTime(0);
                        else
                            return DateTime.Now.AddDays(-1);
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        private void EnviarVendas(List<DateTime> datas)
        {
            // data tracks the day being sent, so the catch below records a failure under that day.
            DateTime data = DateTime.Now.AddDays(-1);
            try
            {
                //Envia para cada data
                foreach (var d in datas)
                {
                    try
                    {
                        data = d;

                        //Envia por filial
                        var filiais = MideZo.Model.Empresa.Todas();
                        foreach (var f in filiais)
                        {
                            ListaVenda lista = VendaScudra.TodasPorEmpresa(f, d);

                            if (lista.Items.Count > 0)
                            {
                                //Tira parte da lista e envia de 250 em 250 vendas
                                int skip = 0;
                                while (skip < lista.Items.Count)
                                {
                                    try
                                    {
                                        // Example: 600 sales go out as batches of 250, 250 and
                                        // 100, at skip 0, 250 and 500.
                                        var lst = new ListaVenda((lista.Items.Skip(skip).Take(250)).ToList());

                                        if (lst.Items.Count > 0)
                                            VendaScudra.Integrar(lst);
                                    }
                                    catch (Exception)
                                    {
                                    }

                                    skip += 250;
                                }
                            }
                        }

                        // Reached only when loading the companies and their sales raised nothing
                        // for this day.
                        RegistrarEnvioVenda(d, true);
                    }
                    catch (Exception err)
                    {
                        RegistrarEnvioVenda(data, false, err.Message);
                    }
                }
            }
            catch
            {
                throw;
            }
        }

    }
}
