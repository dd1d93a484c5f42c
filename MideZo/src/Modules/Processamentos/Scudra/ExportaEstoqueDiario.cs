/*
 * Daily job that sends stock snapshots per company to the remote service.
 * RecuperaDatasIntegracaoEstoque supplies every date from the last recorded send up to today. For
 * each date, the job skips the date when its monthly table is absent, unless the date is today. It
 * then collects stock in batches of up to 1000 per company, resuming after the last item already
 * sent. It waits until the product integration queue is empty before sending each batch and
 * recording the last item with the result.
 */
#region Usings

using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using MideZo.Model;
using MideZo.Model.Scudra;
using MideZo.Model.Scudra.Autenticacao;
using MideZo.Model.Scudra.Estoque;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading;
using EvneNex;
using EvneNex.DB;
using Core = MideZo.Core;
#endregion

namespace MideZo.Modules.Processamentos.Scudra
{
    public sealed class ExportaEstoqueDiario : BaseProcessamento
    {
        #region Methods

        public override int Id()
        {
            return 61;
        }
        public override string Descricao()
        {
            return "Integração de Estoque - Scudra";
        }
        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Scudra;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = false;
            Continuo = false;
            // It runs daily, so Intervalo is set to 0.
            Periodicidade = Periodicidade.Diaria;
            Configuravel = true;
            Intervalo = 0;
            IntervaloErro = 0;
            PrevisaoExecucao = DateTime.Now.AddDays(1);
        }

        public override bool Processar()
        {
            try
            {
                int LIMITE = 1000;
                if (TokenBody.ExisteConfiguracao())
                {
                    var listaEstoque = new List<EstoqueDiario>();
                    foreach (var data in RecuperaDatasIntegracaoEstoque())
                    {
                        // The list is emptied per date, so all of one date's batches are sent
                        // before the next date is collected.
                        listaEstoque.Clear();
                        // The table name is "diario" plus the two-digit month and the last two
                        // digits of the year: month 7 with a year ending in 25 gives "diario0725".
                        // A date whose table does not exist is skipped, unless the date is today.
                        if (!BaseModel.TabelaExiste("diario" + data.Month.ToString("D2") + data.Year.ToString().Substring(2)) && data != DateTime.Now.Date) //Estoque do mês atual que não foi emitido ainda
                            continue;
                        foreach (var empresa in Empresa.Todas())
                        {
                            var produto = new Produto();
                            // A result of 0 means nothing was sent yet for this date and company.
                            // Starting one below the first active code puts codigo in the same
                            // position as the resumed case, where it holds the last code already
                            // sent.
                            var codigo = EstoqueDiario.RecuperaUltimoItemEnviadoParaScudra(data, empresa.Codigo);
                            if (codigo == 0)
                            {
                                codigo = produto.PrimeiroCodigoAtivo(empresa.Codigo);
                                codigo = codigo - 1;
                            }
                            var ultimoProduto = produto.UltimoCodigoAtivo(empresa.Codigo);
                            while (codigo < ultimoProduto)
                            {
                                var estoque = EstoqueDiario.TodosPorEmpresa(empresa, ref codigo, LIMITE, data); // item by ref
                                if (estoque.Items.Count > 0)
                                    listaEstoque.Add(estoque);
                                else
                                    break;
                            }
                        }
                        // This polls every 5 seconds with no upper bound, blocking the thread
                        // until ExistemProdutosFilaIntegracao returns false.
                        while (EntidadeIntegracao.ExistemProdutosFilaIntegracao())
                        {
                            Thread.Sleep(5000);
                        }
                        foreach (var estoque in listaEstoque)
                        {
                            if (estoque.Items.Count > 0)
                            {
                                var result = estoque.Integrar();
                                // The last item of each batch is recorded together with the send
                                // result.
                                EstoqueDiario.RegistrarEnvio(estoque.Items.Last(), result);
                            }
                        }
                    }
                }
                else
                {
                    throw new LinearMonitorCommons.MonitorException(
                        "{\"mensagem\": \"Dados para login na integração com a SCUDRA não configurados.\"}",
                        LinearMonitorCommons.MonitorExceptionEnum.Types.Alerta, Util.NumeroErroDadosIntegracaoDesconfigurado);
                }
            }
            catch (Exception)
            {
                throw;
            }
            return true;
        }

        private List<DateTime> RecuperaDatasIntegracaoEstoque()
        {
            try
            {
                // The query reads only the most recent send date.
                string m_sql = "select data_envio from estoques_enviados_scudra order by data_envio desc limit 1 ";
                // If nothing has been sent yet, the range begins and ends at today.
                var dataInicial = DateTime.Now.Date;
                var ret = new List<DateTime>();
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                using (IDataReader dr = DBHelper.RecuperaReader(m_sql, conexao))
                {
                    if (dr.Read())
                    {
                        dataInicial = dr.GetDateTime(0);
                    }
                }
                // The range includes both ends: a last send three days ago yields four dates, from
                // that day through today. A stored date later than today yields an empty list.
                for (DateTime data = dataInicial; data <= DateTime.Now.Date; data = data.AddDays(1))
                    ret.Add(data);
                return ret;
            }
            catch (Exception)
            {
                throw;
            }            
        }

        #endregion
    }
}
