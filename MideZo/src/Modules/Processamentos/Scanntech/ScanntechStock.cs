/*
 * Sends stock-related data for Scanntech store locations: deposits, products, packagings and daily
 * stock positions. Three static helpers report what is still pending. Executar gates on
 * SCANNTECH_HABILITADO and on the stock flag of config 1, which it stores in a field that every
 * transmission step reads. Processar copies es1 joined with es1p for the companies in
 * scanntech_locais into a temporary table and passes its name to the four steps in a fixed order.
 * It drops the table afterwards whether or not they succeed. Each step logs its exception through
 * TrataErroLog and rethrows it, so a failure stops the steps after it.
 */
using MideZo.Core.Modules.Processamentos;
using MideZo.Model;
using MideZo.Model.Scanntech;
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.Data;
using System.Reflection;

namespace MideZo.Modules.Processamentos.Scanntech
{
    public sealed class ScanntechStock : BaseProcessamento
    {
        /// <summary>
        /// Executar assigns this before calling Processar, and the transmission methods read it, so
        /// they cannot run before that assignment.
        /// </summary>
        private ScanntechConfig config;

        public override int Id() { return 115; }
        public override string Descricao() { return "Integração Scanntech - Stock"; }
        public override GrupoProcessamento Grupo() { return GrupoProcessamento.Scanntech; }
        /// <summary>
        /// This job does not run in parallel with other jobs.
        /// </summary>
        public override bool ExecutaEmParalelo() { return false; }

        public override void OnConfigure()
        {
            base.OnConfigure();

            Habilitado = true;
            Continuo = false;
            Periodicidade = MideZo.Core.Model.Periodicidade.Diaria;
            Configuravel = false;

            Intervalo = 0;
            IntervaloErro = 0;

            // The first run is at 22:00 on the following day.
            PrevisaoExecucao = LinearMonitorCommons.Helper.SetTime(DateTime.Now.AddDays(1), 22, 0, 0);
        }

        public override void Executar(MideZo.Core.Model.Processamento processamento)
        {
            try
            {
                int scanHabilitado = Helper.RecuperarParametro<int>("SCANNTECH_HABILITADO");

                if (scanHabilitado == 0)
                    throw new MonitorException($"Parâmetro SCANNTECH_HABILITADO = {scanHabilitado}");

                // This job reads config 1, while the other Scanntech jobs here use config 0.
                this.config = new ScanntechConfig(1);

                if (config.EstoquesHabilitado == 0)
                    throw new MonitorException($"Processamento Produtos/Estoque não habilitado.");

                if (this.Processar())
                    processamento.Atualiza();
            }
            catch (Exception err)
            {
                processamento?.RegistraFalha(err);
            }
        }

        public override bool Processar()
        {
            // Name for the temporary copy of the product data, derived from scannES1.
            string tableProdutos = DBHelper.RetornaNomeTabelaTemporaria("scannES1");

            try
            {
                // The copy fills es1_alx with the company code and adds a constant sales channel
                // 1. It copies every company present in scanntech_locais, active or not, while the
                // later product, packaging and stock steps iterate only active locations.
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(@"create table " + tableProdutos +
                    @" 
                select es1.es1_cod, es1.es1_empresa, es1.es1_empresa as es1_alx, es1p.es1_desc, es1p.es1_codbarra, 
                es1.es1_pesavel, es1.es1_um, es1.es1_qembv, 1 as canalvenda, es1.es1_ultvenda, es1.es1_ativo 
                from es1 inner join es1p on es1.es1_cod = es1p.es1_cod 
                where es1.es1_empresa in (select emp_codigo from scanntech_locais)");

                TransmissaoDepositos(tableProdutos);
                TransmissaoProdutos(tableProdutos);
                TransmissaoEmbalagens(tableProdutos);
                TransmissaoEstoques(tableProdutos);

                return true;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
            finally
            {
                // The drop sits in finally so the temporary table is removed even when a step
                // throws.
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("drop table if exists " + tableProdutos);
            }
        }

        private void TransmissaoDepositos(string tempProdutos)
        {
            try
            {
                // Pending deposits with Novo == 1 are sent as new, and the rest are updated under
                // their existing deposit code.
                var tDispPendentes = ScanntechStockDepositos.PendentesTransmissao(tempProdutos);

                if(tDispPendentes.Count > 0)
                {
                    foreach(ScanntechStockDepositos of in tDispPendentes)
                    {
                        if(of.Novo == 1)
                        {
                            of.TransmitirDeposito(config);
                        }
                        else
                        {
                            of.AtualizarDeposito(config, of.CodigoDeposito);
                        }
                    }
                }

                // Deletions run after the inserts and updates, each by its deposit code.
                var tDispExcluidos = ScanntechStockDepositos.PendentesExclusao(tempProdutos);

                if(tDispExcluidos.Count > 0)
                {
                    foreach(ScanntechStockDepositos of in tDispExcluidos)
                    {
                        of.ExcluirDeposito(config, of.CodigoDeposito);
                    }
                }
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        private void TransmissaoProdutos(string tempProdutos)
        {
            try
            {
                // Products are sent one active location at a time, reading each location's
                // emp_codigo while the reader stays open.
                var sql = @"select emp_codigo from scanntech_locais where ativo = 1";
                {
                    using (IDbConnection connLocal = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                    using (IDataReader readerLocal = DBHelper.RecuperaReader(sql, connLocal))
                    {
                        while (readerLocal.Read())
                        {
                            lock (this)
                            {
                                // emp_codigo is read as a 16-bit integer and widened to int.
                                int emp_codigo = readerLocal.GetInt16(readerLocal.GetOrdinal("emp_codigo"));
                                ScanntechStockProdutos.Transmissao(tempProdutos, emp_codigo, config);
                            }
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        private void TransmissaoEmbalagens(string tempProdutos)
        {
            try
            {
                var sql = @"select emp_codigo from scanntech_locais where ativo = 1";
                {
                    using (IDbConnection connLocal = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                    using (IDataReader readerLocal = DBHelper.RecuperaReader(sql, connLocal))
                    {
                        while (readerLocal.Read())
                        {
                            int emp_codigo = readerLocal.GetInt16(readerLocal.GetOrdinal("emp_codigo"));
                            ScanntechStockEmbalagens.Transmissao(tempProdutos, emp_codigo, config);
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        private void TransmissaoEstoques(string tempProdutos)
        {
            // dataInicio is yesterday and dataFim is sixty days back; together they bound which
            // days are sent for each location.
            DateTime ultimoEnvio, dataInicio = LinearMonitorCommons.Helper.DataSistema().Date.AddDays(-1), dataFim = LinearMonitorCommons.Helper.DataSistema().Date.AddDays(-60);

            try
            {
                var sql = @"select emp_codigo from scanntech_locais where ativo = 1";
                {
                    using (IDbConnection connLocal = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                    using (IDataReader readerLocal = DBHelper.RecuperaReader(sql, connLocal))
                    {
                        while (readerLocal.Read())
                        {
                            int emp_codigo = readerLocal.GetInt16(readerLocal.GetOrdinal("emp_codigo"));

                            // The start is the day after the location's last stored stock date, or
                            // yesterday when it has none.
                            ultimoEnvio = RecuperaUltimoEnvio(emp_codigo);

                            // The start is clamped so at most the last sixty days are sent; for
                            // example, a location last sent 100 days ago restarts at day -60.
                            if (ultimoEnvio < dataFim)
                                ultimoEnvio = dataFim;

                            // Example: today is the 20th and the last stored date is the 17th, so
                            // ultimoEnvio is the 18th and the loop sends the 18th and the 19th,
                            // one call per day. If the last stored date is the 19th, the start is
                            // the 20th, which is later than yesterday, so nothing is sent.
                            if (ultimoEnvio <= dataInicio)
                            {
                                for (DateTime data = ultimoEnvio; data <= dataInicio; data = data.AddDays(1))
                                {
                                    ScanntechStockEstoques.Transmissao(tempProdutos, emp_codigo, config, data);
                                }
                            }
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Returns the next day to send for one company. That is the day after its latest
        /// scanntech_estoques date, or yesterday when it has no rows or only a null maximum.
        /// </summary>
        private static DateTime RecuperaUltimoEnvio(int filial)
        {
            DateTime dataInicio, dataFim;

            try
            {
                dataFim = LinearMonitorCommons.Helper.DataSistema().Date;
                dataInicio = dataFim.AddDays(-1);

                var sql = "select max(date(data)) as ultima from scanntech_estoques where es1_empresa = {0}";
                // filial is an int, so the value placed in the query is only a number.
                sql = String.Format(sql, filial);

                using (IDbConnection conn = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                using (IDataReader reader = DBHelper.RecuperaReader(sql, conn))
                {
                    if (reader.Read() && !reader.IsDBNull(reader.GetOrdinal("ultima")))
                    {
                        dataFim = reader.GetDateTime(reader.GetOrdinal("ultima"));
                        dataInicio = dataFim.AddDays(1);
                    }
                }

                return dataInicio;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Counts products that still need sending from a fresh temporary copy of es1 and es1p. A
        /// product counts when it has no scanntech_produtos row for the same company, or when its
        /// description or weighable flag differs. It also counts when its unit differs and the
        /// stored unit is not empty. Returns 0 when no row matches.
        /// </summary>
        public static long ProdutosPendentes()
        {
            // Uses a generated temporary name, separate from the one Processar builds, and removes
            // the table in finally through Util.ExcluirCopiaTabela.
            string tempProdutos = DBHelper.RetornaNomeTabelaTemporaria();
            long pendentes = 0;

            try
            {
                // Unlike Processar's copy, this one keeps the real es1_alx and has no es1_ativo
                // column.
                var sql = @"create table " + tempProdutos +
                    @" 
                select es1.es1_cod, es1.es1_empresa, es1.es1_alx, es1p.es1_desc, es1p.es1_codbarra, 
                es1.es1_pesavel, es1.es1_um, es1.es1_qembv, 1 as canalvenda, es1.es1_ultvenda 
                from es1 inner join es1p on es1.es1_cod = es1p.es1_cod 
                where es1.es1_empresa in (select emp_codigo from scanntech_locais)";
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(sql);

                sql = @"select l.es1_cod as l_es1_cod, l.es1_alx as l_es1_alx, l.es1_desc as l_es1_desc, 
                l.es1_codbarra as l_es1_codbarra, l.es1_pesavel as l_es1_pesavel, l.es1_um as l_es1_um, l.es1_qembv, 
                sc.es1_cod as sc_es1_cod, sc.es1_alx as sc_es1_alx, sc.es1_desc as sc_es1_desc, 
                sc.es1_pesavel as sc_es1_pesavel, sc.es1_um as sc_es1_um 
                from " + tempProdutos + @" l 
                left join scanntech_produtos sc on sc.es1_cod = l.es1_cod and sc.es1_empresa = l.es1_empresa 
                where (sc.es1_cod is null or sc.es1_desc <> l.es1_desc 
                or sc.es1_pesavel <> l.es1_pesavel or (sc.es1_um <> '' and sc.es1_um <> l.es1_um)) order by l.es1_cod";
                {
                    using (IDbConnection conn = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                    using (IDataReader reader = DBHelper.RecuperaReader(sql, conn))
                    {
                        if (EvneNex.DB.DBHelper.HasRow(reader))
                            pendentes = EvneNex.DB.DBHelper.RecordCountReader(reader);
                    }
                }

                return pendentes;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
            finally
            {
                Util.ExcluirCopiaTabela(tempProdutos);
            }
        }

        /// <summary>
        /// Returns the number of days between yesterday and the latest stored stock date across all
        /// companies. For example, yesterday the 19th and a latest date of the 16th gives 3. No
        /// rows gives 0, and a latest date after yesterday gives a negative number.
        /// </summary>
        public static int EstoquesPendentes()
        {
            try
            {
                DateTime dataInicio = LinearMonitorCommons.Helper.DataSistema().Date.AddDays(-1), dataFim = LinearMonitorCommons.Helper.DataSistema().Date.AddDays(-1);

                var sql = "select max(date(data)) as ultima from scanntech_estoques";
                {
                    using (IDbConnection conn = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                    using (IDataReader reader = DBHelper.RecuperaReader(sql, conn))
                    {
                        if (reader.Read() && !reader.IsDBNull(reader.GetOrdinal("ultima")))
                            dataFim = reader.GetDateTime(reader.GetOrdinal("ultima"));
                    }
                }
                TimeSpan periodo = dataInicio - dataFim;

                return (int)(periodo.TotalDays);
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }
        public static string UltimoEstoqueEnviado()
        {
            try
            {
                // Placeholder returned when scanntech_estoques holds no date.
                string resultado = "__/__/____";

                var sql = "select max(date(data)) as ultima from scanntech_estoques";
                {
                    using (IDbConnection conn = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                    using (IDataReader reader = DBHelper.RecuperaReader(sql, conn))
                    {
                        if (reader.Read() && !reader.IsDBNull(reader.GetOrdinal("ultima")))
                            resultado = reader.GetDateTime(reader.GetOrdinal("ultima")).ToString("dd/MM/yyyy");
                    }
                }

                return resultado;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }
    }
}
