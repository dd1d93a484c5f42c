using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using System.Reflection;
using System.Windows.Forms;
using CydeRo;
using CydeRo.Model;
using EvneNex.DB;
using EvneNex.Model;
using EvneNex.Entities.Vendas;
using Xunit;

namespace Linear.Tests.CydeRoPainel
{
    [Collection("EvneNex banco")]
    public partial class MonitorTests
    {
        private static T Controle<T>(Form painel, string nome) where T : Control
            => painel.Controls.Find(nome, true).OfType<T>().Single();

        private static void Chama(object alvo, string metodo, params object[] args)
            => alvo.GetType().GetMethod(metodo, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public).Invoke(alvo, args);

        /// <summary>The monitor tab's search of one day and one till, up to 25 rows.</summary>
        private static void PesquisarCaixaDoDia(FrmPainel painel, DateTime dia, string caixa)
        {
            Controle<CheckBox>(painel, "chkPeriodo").Checked = true;
            Controle<DateTimePicker>(painel, "cboData").Value = dia;
            Controle<DateTimePicker>(painel, "cboDataFim").Value = dia;
            Controle<CheckBox>(painel, "chkFilial").Checked = true;
            Controle<ComboBox>(painel, "cboCaixa").Text = caixa;
            Controle<TextBox>(painel, "txtRegistros").Text = "25";
            Chama(painel, "btnPesquisar_Click", painel, EventArgs.Empty);
        }

        private static bool Espera(Func<bool> condicao, int segundos = 30)
        {
            var relogio = Stopwatch.StartNew();
            while (!condicao() && relogio.Elapsed.TotalSeconds < segundos)
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(20);
            }
            return condicao();
        }

        /// <summary>
        /// Brings the screen's awaits back to this test's thread, which pumps them in Espera, until
        /// disposed. Mono's WindowsFormsSynchronizationContext posts to one control made by the
        /// thread that first used it, which after other tests in the run is a thread that no longer
        /// pumps, and it installs itself on each new control unless AutoInstall is off.
        /// </summary>
        internal sealed class ContextoDaTela : System.Threading.SynchronizationContext, IDisposable
        {
            private readonly Control tela;
            private readonly System.Threading.SynchronizationContext anterior = Current;
            public ContextoDaTela(Control tela)
            {
                this.tela = tela;
                WindowsFormsSynchronizationContext.AutoInstall = false;
                SetSynchronizationContext(this);
            }
            public override void Post(System.Threading.SendOrPostCallback d, object state) => tela.BeginInvoke(d, state);
            public override void Send(System.Threading.SendOrPostCallback d, object state) => tela.Invoke(d, state);
            public void Dispose()
            {
                SetSynchronizationContext(anterior);
                WindowsFormsSynchronizationContext.AutoInstall = true;
            }
        }

        [Fact]
        public void Pesquisa_MostraAsNFCeDoDiaNoGrid()
        {
            Assert.True(DBHelper.CarregaConfiguracoes());
            var dia = new DateTime(2025, 8, 13);
            var tabela = new wsLinear_arqs().CriarTabelaWsLinear(dia);
            BaseModel.ExecutaQueryDT($"delete from {tabela} where loja = 941");
            foreach (long numero in new long[] { 11, 12 })
                new wsLinear_arqs
                {
                    NomeTabela = tabela, data = "2025-08-13", datamov = "2025-08-13", hora = "10:0" + numero % 10 + ":00",
                    NomeArq = "NFCe941" + numero, loja = 941, caixa = 7, serie = 1, num_nfce = numero, rv = numero,
                    tipo_arq = 1, status_arq = 1, WsCstat = 100, ChaveNFe = "3525080000000000019165941" + numero.ToString("0000000000000000000")
                }.Gravar();

            using (var painel = new FrmPainel())
            {
                painel.Show();
                Application.DoEvents();
                using (new ContextoDaTela(painel))
                try
                {
                    PesquisarCaixaDoDia(painel, dia, "7");

                    var grid = Controle<DataGridView>(painel, "DtgMonitor");
                    Assert.True(Espera(() => grid.Rows.Cast<DataGridViewRow>().Count(r => Convert.ToString(r.Cells["Filial"].Value) == "941") == 2));
                    Assert.Equal(new[] { "000000011", "000000012" },
                        grid.Rows.Cast<DataGridViewRow>().Where(r => Convert.ToString(r.Cells["Filial"].Value) == "941").Select(r => r.Cells["NumNFCe"].Value));
                }
                finally
                {
                    clsGeralPainel.timerVerificaAPI?.Stop();
                    painel.Close();
                }
            }
        }
            [Fact]
        public void ConsultaStatus_PedeAoServicoEDevolveOcStatDaSefaz()
        {
            var livre = new TcpListener(IPAddress.Loopback, 0);
            livre.Start();
            int porta = ((IPEndPoint)livre.LocalEndpoint).Port;
            livre.Stop();
            var servico = new HttpListener();
            servico.Prefixes.Add($"http://127.0.0.1:{porta}/");
            servico.Start();
            string pedido = null;
            Task atendimento = Task.Run(() =>
            {
                HttpListenerContext ctx = servico.GetContext();
                pedido = ctx.Request.Url.AbsolutePath + " " + new StreamReader(ctx.Request.InputStream).ReadToEnd();
                string xml = "<retConsSitNFe xmlns='http://www.portalfiscal.inf.br/nfe' versao='4.00'><cStat>100</cStat><xMotivo>Autorizado o uso da NF-e</xMotivo></retConsSitNFe>";
                byte[] resposta = Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(new { TipoRetorno = "XML_CONSULTACHAVE", XmlRetorno = xml }));
                ctx.Response.ContentType = "application/json";
                ctx.Response.OutputStream.Write(resposta, 0, resposta.Length);
                ctx.Response.Close();
            });
            string url = $"http://127.0.0.1:{porta}/";
            BaseModel.ExecutaQueryDT("insert into wslinear_configuracoes (base_url, habilitado, porta_liberada_no_firewall) values ('" + url + "', 1, 1)");
            try
            {
                object retWS = null;
                string chave = "35250800000000000191659430000000071000000000";
                Assert.True(clsGeralPainel.WsConsultarChaveNFCe(1, 943, chave, out global::LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe.retConsSitNFe ret,
                                                                 ref retWS, 7, 1, 7, "2025-08-13", 1, 1));
                Assert.True(atendimento.Wait(TimeSpan.FromSeconds(30)));
                Assert.Contains("/api/WsNFCe/upload", pedido);
                Assert.Contains("\"TipoArquivo\":\"XML_CONSULTACHAVE\"", pedido);
                Assert.Contains(chave, pedido);
                Assert.Equal(100, ret.cStat);
                Assert.Equal("Autorizado o uso da NF-e", ret.xMotivo);
            }
            finally
            {
                servico.Close();
                BaseModel.ExecutaQueryDT("delete from wslinear_configuracoes where base_url = '" + url + "'");
            }
        }

        [Fact]
        public void StatusOperacional_AplicaAContingenciaQueOServicoInforma()
        {
            Assert.True(DBHelper.CarregaConfiguracoes());
            var geral = new clsGeralPainel();
            using (var api = new ApiLocal((caminho, corpo) => Newtonsoft.Json.JsonConvert.SerializeObject(new Dictionary<string, object> {
                       ["status"] = "OK", ["internet"] = "false", ["VersaoVelleTo"] = "", ["CONTPEND_EXEC"] = false,
                       ["CONTAUTO_HABILITADO"] = true, ["CONTAUTO_TIME"] = "2025-08-19 10:30:00", ["PossuiRestricao"] = false, ["CONTAUTOPDV_TIME"] = "" })))
            try
            {
                geral.THDWsLinear(null, null);
                Assert.Contains("\"TipoArquivo\":\"WS_STATUSOPERACIONAL\"", api.Pedido("/api/ConsultasSG/upload"));
                Assert.True(clsGeralPainel.Cont_Forcar_Temporario);
                Assert.Equal(new DateTime(2025, 8, 19, 10, 30, 0), clsGeralPainel.Cont_TempororizadorContingencia);
                Assert.True(geral.bWSLive);
            }
            finally
            {
                clsGeralPainel.Cont_Forcar_Temporario = false;
                clsGeralPainel.iContEnvio = 0;
            }
        }

        [Fact]
        public void StatusOperacional_PararDesligaAConsultaPeriodica()
        {
            var geral = new clsGeralPainel();
            Assert.True(geral.THDWsLinearStatusOperacional(1, 999, "", 0, true));
            Assert.True(geral.THDWsLinearStatusOperacional(1, 999, "", 0, false));
            Assert.False(clsGeralPainel.timerVerificaAPI.Enabled);
        }

        [Fact]
        public void CaixasAtivos_ListaOsCaixasQueFalaramNoUltimoMinuto()
        {
            Assert.True(DBHelper.CarregaConfiguracoes());
            BaseModel.ExecutaQueryDT("replace into cadecf (filial, caixa, tipo, ecf_cessado) values (944, 3, 3, 0), (944, 4, 3, 0)");
            BaseModel.ExecutaQueryDT("delete from wslinear_cxlive where loja = 944");
            BaseModel.ExecutaQueryDT("insert into wslinear_cxlive (caixa, loja, datahora, IpCaixa) values (3, 944, now(), '127.0.0.3'), (4, 944, now() - interval 1 day, '127.0.0.4')");
            using (var painel = new FrmPainel())
            {
                try
                {
                    Chama(painel, "Carregar_Caixas", 944, true);
                    var caixas = Controle<ListView>(painel, "LstCaixas").Items.Cast<ListViewItem>().ToList();
                    ListViewItem caixa = Assert.Single(caixas);
                    Assert.Equal("Caixa: 3 || Filial: 944", caixa.Text);
                    Assert.Equal("127.0.0.3", caixa.Tag);
                }
                finally
                {
                    clsGeralPainel.timerVerificaAPI?.Stop();
                }
            }
        }
            [Fact]
        public void Integracoes_MostraOsLogsDoDia()
        {
            Assert.True(DBHelper.CarregaConfiguracoes());
            BaseModel.ExecutaQueryDT("delete from integracao_logs where id_origem = 'T945'");
            BaseModel.ExecutaQueryDT("insert into integracao_logs (nome_integracao, data, hora, filial, origem, id_origem, url, retorno, payload, status) values "
                                     + "('MELIUZ', '2025-08-13', '09:15:00', 945, 'PDV', 'T945', 'http://127.0.0.1/x', 'ok', '{}', 1)");
            using (var painel = new FrmPainel())
            {
                painel.Show();
                Application.DoEvents();
                try
                {
                    painel.tbPages.SelectedTab = painel.tbPages.TabPages["tabSG"];
                    Application.DoEvents();
                    Controle<DateTimePicker>(painel, "dtIncio_int").Value = new DateTime(2025, 8, 13);
                    Controle<CheckBox>(painel, "chkFilial").Checked = true;
                    Controle<TextBox>(painel, "txtIDOrigem_int").Text = "T945";
                    Chama(painel, "button10_Click", painel, EventArgs.Empty);

                    DataGridViewRow log = Assert.Single(Controle<DataGridView>(painel, "dtgIntegracao").Rows.Cast<DataGridViewRow>());
                    Assert.Equal("SUCESSO", log.Cells["int_status"].Value);
                    Assert.Equal("MELIUZ", log.Cells["int_NomeItengracao"].Value);
                    Assert.Equal("945", log.Cells["int_filial"].Value);
                }
                finally
                {
                    clsGeralPainel.timerVerificaAPI?.Stop();
                    painel.Close();
                }
            }
        }
            [Fact]
        public void Inutilizacao_ListaOsNumerosDoSaltoDaFilial()
        {
            Assert.True(DBHelper.CarregaConfiguracoes());
            var tabela = new wsLinear_arqs().CriarTabelaWsLinear(new DateTime(2025, 8, 15));
            BaseModel.ExecutaQueryDT($"delete from {tabela} where loja = 946");
            BaseModel.ExecutaQueryDT("insert ignore into empresa (emp_codigo, emp_uf) values ('946', 'SP')");
            foreach (long numero in new long[] { 1, 2, 5, 6 })
                new wsLinear_arqs
                {
                    NomeTabela = tabela, data = "2025-08-10", datamov = "2025-08-10", hora = "10:00:00", NomeArq = "NFCe946" + numero,
                    loja = 946, caixa = 1, serie = 1, num_nfce = numero, rv = numero, tipo_arq = 1, status_arq = 1, WsCstat = 100,
                    ChaveNFe = "3525080000000000019165946" + numero.ToString("0000000000000000000")
                }.Gravar();
            using (var painel = new FrmPainel())
            {
                painel.Show();
                Application.DoEvents();
                using (new ContextoDaTela(painel))
                try
                {
                    var gerente = painel.tbPages.TabPages["tabDadosNFCe"].Controls.OfType<TabControl>().Single();
                    gerente.SelectedTab = gerente.TabPages["tbInutilizacao"];
                    Application.DoEvents();
                    Controle<DateTimePicker>(painel, "dtMes").Value = new DateTime(2025, 8, 1);
                    Controle<ComboBox>(painel, "cboFilialLacunas").SelectedItem = "946";
                    Chama(painel, "button9_Click", painel, EventArgs.Empty);

                    var saltos = Controle<DataGridView>(painel, "dtgSaltos");
                    Assert.True(Espera(() => Controle<Label>(painel, "lblSaltosTotal").Text == "1"));
                    Assert.Equal(new[] { "000000003", "000000004" }, saltos.Rows.Cast<DataGridViewRow>().Select(r => r.Cells["iniciolacuna"].Value));
                    Assert.All(saltos.Rows.Cast<DataGridViewRow>(), r => Assert.Equal("Inutilizar", r.Cells["btnInutFaixa"].Value));
                }
                finally
                {
                    clsGeralPainel.FecharAguarde = true;
                    clsGeralPainel.timerVerificaAPI?.Stop();
                    painel.Close();
                }
            }
        }
            [Fact]
        public void Exportacao_ListaAsNFCeDoPeriodoDaFilial()
        {
            Assert.True(DBHelper.CarregaConfiguracoes());
            var tabela = new wsLinear_arqs().CriarTabelaWsLinear(new DateTime(2025, 8, 15));
            BaseModel.ExecutaQueryDT($"delete from {tabela} where loja = 947");
            BaseModel.ExecutaQueryDT("insert ignore into empresa (emp_codigo, emp_uf) values ('947', 'SP')");
            foreach (long numero in new long[] { 21, 22 })
                new wsLinear_arqs
                {
                    NomeTabela = tabela, data = "2025-08-11", datamov = "2025-08-11", hora = "10:00:00", NomeArq = "NFCe947" + numero,
                    loja = 947, caixa = 2, serie = 1, num_nfce = numero, rv = numero, tipo_arq = 1, status_arq = 1, WsCstat = 100,
                    ChaveNFe = "3525080000000000019165947" + numero.ToString("0000000000000000000")
                }.Gravar();
            using (var painel = new FrmPainel())
            {
                painel.Show();
                Application.DoEvents();
                try
                {
                    var gerente = painel.tbPages.TabPages["tabDadosNFCe"].Controls.OfType<TabControl>().Single();
                    gerente.SelectedTab = gerente.TabPages["tbExportacao"];
                    Application.DoEvents();
                    Controle<DateTimePicker>(painel, "dtInicialExp").Value = new DateTime(2025, 8, 1);
                    Controle<DateTimePicker>(painel, "dtFinalExp").Value = new DateTime(2025, 8, 31);
                    var filial = Controle<ComboBox>(painel, "cboFilialExp");
                    filial.SelectedItem = filial.Items.Cast<object>().First(i => i.ToString() == "947");
                    Chama(painel, "btnPesquisarExp_Click", painel, EventArgs.Empty);

                    var grid = Controle<DataGridView>(painel, "dtgExportacaoXML");
                    Assert.True(Espera(() => grid.Rows.Count == 2));
                }
                finally
                {
                    clsGeralPainel.FecharAguarde = true;
                    clsGeralPainel.timerVerificaAPI?.Stop();
                    painel.Close();
                }
            }
        }
            [Fact]
        public void PainelAnalitico_DesenhaOsStatusDoPeriodo()
        {
            Assert.True(DBHelper.CarregaConfiguracoes());
            var tabela = new wsLinear_arqs().CriarTabelaWsLinear(new DateTime(2025, 8, 15));
            BaseModel.ExecutaQueryDT($"delete from {tabela} where loja = 948");
            BaseModel.ExecutaQueryDT("insert ignore into empresa (emp_codigo, emp_uf) values ('948', 'SP')");
            foreach (var (numero, status) in new[] { (31L, 1), (32L, 1), (33L, 5) })
                new wsLinear_arqs
                {
                    NomeTabela = tabela, data = "2025-08-12", datamov = "2025-08-12", hora = "10:00:00", NomeArq = "NFCe948" + numero,
                    loja = 948, caixa = 1, serie = 1, num_nfce = numero, rv = numero, tipo_arq = 1, status_arq = status, WsCstat = 100,
                    ChaveNFe = "3525080000000000019165948" + numero.ToString("0000000000000000000")
                }.Gravar();
            using (var painel = new FrmPainel())
            {
                painel.Show();
                Application.DoEvents();
                using (new ContextoDaTela(painel))
                try
                {
                    painel.tbPages.SelectedTab = painel.tbPages.TabPages["tbGraphs"];
                    Application.DoEvents();
                    Controle<DateTimePicker>(painel, "dtInicioAnalitico").Value = new DateTime(2025, 8, 1);
                    Controle<DateTimePicker>(painel, "dtFimAnalitico").Value = new DateTime(2025, 8, 31);
                    var filial = Controle<ComboBox>(painel, "cboFilialAnalitico");
                    filial.SelectedItem = filial.Items.Cast<object>().First(i => i.ToString() == "948");
                    Chama(painel, "btnPesquisarAnalitico_Click", painel, EventArgs.Empty);

                    dynamic grafico = painel.Controls.Find("grafWSStatus", true).Single();
                    Assert.True(Espera(() => (int)grafico.Series[0].Points.Count == 2));
                    Assert.Equal(new[] { "Normal (2)", "Rejeitado (1)" },
                                 ((System.Collections.IEnumerable)grafico.Series[0].Points).Cast<dynamic>().Select(p => (string)p.LegendText));
                }
                finally
                {
                    clsGeralPainel.FecharAguarde = true;
                    clsGeralPainel.timerVerificaAPI?.Stop();
                    painel.Close();
                }
            }
        }
            [Fact]
        public void Configuracoes_ListaAPastaRXDeCadaLoja()
        {
            Assert.True(DBHelper.CarregaConfiguracoes());
            BaseModel.ExecutaQueryDT("delete from wslinear_configuracoes_lojas where loja = 949");
            BaseModel.ExecutaQueryDT("insert into wslinear_configuracoes_lojas (loja, rx) values (949, '/tmp/rx949')");
            using (var painel = new FrmPainel())
            {
                try
                {
                    Chama(painel, "Carregar_Configuracoes_Empresa");
                    DataGridViewRow loja = Assert.Single(Controle<DataGridView>(painel, "grdConfigEmpresa").Rows.Cast<DataGridViewRow>()
                                                         .Where(r => Convert.ToString(r.Cells[1].Value) == "949"));
                    Assert.Equal("/tmp/rx949", loja.Cells[2].Value);
                    Assert.Equal("RX", loja.Cells[2].Tag);
                }
                finally
                {
                    clsGeralPainel.timerVerificaAPI?.Stop();
                    BaseModel.ExecutaQueryDT("delete from wslinear_configuracoes_lojas where loja = 949");
                }
            }
        }
            [Fact]
        public void Utilitarios_ManutencaoDeRegistrosListaOsProcessamentosDaFilial()
        {
            Assert.True(DBHelper.CarregaConfiguracoes());
            BaseModel.ExecutaQueryDT("delete from wslinear_processamento where loja = 950");
            BaseModel.ExecutaQueryDT("insert ignore into empresa (emp_codigo, emp_uf) values ('950', 'SP')");
            BaseModel.ExecutaQueryDT("insert into wslinear_processamento (status, loja, data, caixa, serie, num_nfce, rv, tipoproc, situacao, dhProcessamento, processamento_id) values "
                                     + "(1, 950, '2025-08-05', 2, 1, 41, 41, 1, 'Corrigido', '2025-08-05', 1), (0, 950, '2025-08-05', 2, 1, 42, 42, 1, '', '2025-08-05', 1)");
            using (var painel = new FrmPainel())
            {
                painel.Show();
                Application.DoEvents();
                try
                {
                    painel.tbPages.SelectedTab = painel.tbPages.TabPages["tabADM"];
                    var grid = Controle<DataGridView>(painel, "grdProc");
                    Control pagina = grid;
                    while (!(pagina is TabPage)) pagina = pagina.Parent;
                    ((TabControl)pagina.Parent).SelectedTab = (TabPage)pagina;
                    Application.DoEvents();
                    Controle<DateTimePicker>(painel, "dtProcInicio").Value = new DateTime(2025, 8, 1);
                    Controle<DateTimePicker>(painel, "dtProcFinal").Value = new DateTime(2025, 8, 31);
                    var filial = Controle<ComboBox>(painel, "cboFilialProc");
                    filial.SelectedItem = filial.Items.Cast<object>().First(i => i.ToString() == "950");
                    Controle<CheckBox>(painel, "chkProcAtu").Checked = true;
                    MethodInfo carregar = typeof(FrmPainel).GetMethod("ManutencaoRegistros_CarregarGRID", BindingFlags.Instance | BindingFlags.NonPublic);
                    carregar.Invoke(painel, new[] { Enum.ToObject(carregar.GetParameters()[0].ParameterType, 1) });

                    Assert.Equal("2", Controle<Label>(painel, "lblProcTotal").Text);
                    Assert.Equal(new[] { "000000041", "000000042" },
                                 grid.Rows.Cast<DataGridViewRow>().Select(r => r.Cells["ProcNFCe"].Value).OrderBy(v => v));
                }
                finally
                {
                    clsGeralPainel.timerVerificaAPI?.Stop();
                    painel.Close();
                }
            }
        }

        [Fact]
        public void Utilitarios_RecriarArquivosRecusaOCaixaDeVersaoAnteriorA200501()
        {
            // Caixa 9 da loja 962 ativo, com o driver na versão 20.04.01, que ainda não recria arquivos.
            Assert.True(DBHelper.CarregaConfiguracoes());
            BaseModel.ExecutaQueryDT("insert ignore into empresa (emp_codigo, emp_uf) values ('962', 'SP')");
            BaseModel.ExecutaQueryDT("replace into cadecf (filial, caixa, tipo, ecf_cessado) values (962, 9, 3, 0)");
            BaseModel.ExecutaQueryDT("replace into wslinear_cxlive (caixa, loja, datahora, IpCaixa, ver_driverdll) values (9, 962, now(), '127.0.0.9', '20.04.01')");
            using (var api = new ApiLocal((caminho, corpo) => "null"))
            using (var painel = new FrmPainel())
            {
                painel.Show();
                Application.DoEvents();
                try
                {
                    Controle<RadioButton>(painel, "rbRecArquivos").Checked = true;
                    var filial = Controle<ComboBox>(painel, "cboFilialProc");
                    filial.SelectedItem = filial.Items.Cast<object>().First(i => i.ToString() == "962");
                    var caixas = Controle<CheckedListBox>(painel, "chkProcCaixas");
                    caixas.SetItemChecked(caixas.Items.IndexOf(caixas.Items.Cast<object>().First(c => c.ToString() == "9")), true);
                    Controle<ComboBox>(painel, "cboRecTipoArquivo").SelectedIndex = 0;
                    Controle<CheckBox>(painel, "chkRecIntervalo").Checked = false;

                    using (Linear.Tests.LinearMonitorUITests.Apoio.RespondeMensagens(DialogResult.OK))
                        Assert.False((bool)typeof(FrmPainel).GetMethod("ManutencaoRegistros_Executar", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(painel, null));
                    Assert.Null(api.Pedido("RECRIARARQUIVO_INSERIR"));
                }
                finally
                {
                    clsGeralPainel.timerVerificaAPI?.Stop();
                    painel.Close();
                    BaseModel.ExecutaQueryDT("delete from wslinear_cxlive where loja = 962");
                    BaseModel.ExecutaQueryDT("delete from cadecf where filial = 962");
                }
            }
        }

        [Fact]
        public void ImportacaoColetor_ListaORVSemCFeEntreDoisCFeSeguidosERecusaOJaColetado()
        {
            // Receipt 120 was already collected under code 77: it is listed with that code and
            // Confirmar refuses it.
            Assert.True(DBHelper.CarregaConfiguracoes());
            BaseModel.ExecutaQueryDT("insert ignore into empresa (emp_codigo, emp_uf) values ('951', 'SP')");
            BaseModel.ExecutaQueryDT("drop table if exists log951fin2508, log951cfe2508");
            BaseModel.ExecutaQueryDT("create table log951fin2508 (data date, caixa varchar(3), cupom varchar(6), valor decimal(10,2), tipo int)");
            BaseModel.ExecutaQueryDT("create table log951cfe2508 (rv varchar(10), caixa varchar(3), num_cfe int, dt_doc date)");
            BaseModel.ExecutaQueryDT("insert into log951fin2508 values ('2025-08-05', '005', '000119', 10, 3), ('2025-08-05', '005', '000120', 12.5, 3), ('2025-08-05', '005', '000121', 8, 3)");
            BaseModel.ExecutaQueryDT("insert into log951cfe2508 values ('000119', '005', 4410, '2025-08-05'), ('000121', '005', 4411, '2025-08-05')");
            BaseModel.ExecutaQueryDT("delete from wslinear_processamento where loja = 951");
            BaseModel.ExecutaQueryDT("insert into wslinear_processamento (loja, data, caixa, rv, processamento_id, codControle) values (951, '2025-08-05', 5, 120, 4, 77)");
            using (var painel = new FrmPainel())
            using (var selecao = new ImportacaoColetorSelecionado(painel))
            {
                selecao.Show();
                try
                {
                    selecao.cboImportacaoFilial.SelectedItem = selecao.cboImportacaoFilial.Items.Cast<object>().First(i => i.ToString() == "951");
                    selecao.dtImportacaoInicio.Value = selecao.dtImportacaoFim.Value = new DateTime(2025, 8, 5);
                    using (Linear.Tests.LinearMonitorUITests.Apoio.RespondeMensagens(DialogResult.OK))
                        selecao.btnIncluir.PerformClick();

                    DataGridViewRow venda = Assert.Single(selecao.dgImportacaoColetorSelecionado.Rows.Cast<DataGridViewRow>());
                    Assert.Equal("000120", venda.Cells["importacaoRV"].Value);
                    Assert.Equal("005", venda.Cells["importacaoCaixa"].Value);
                    Assert.Equal(77L, venda.Cells["importacaoCodigoColeta"].Value);
                    using (Linear.Tests.LinearMonitorUITests.Apoio.RespondeMensagens(DialogResult.OK))
                        selecao.btnConfirmar.PerformClick();
                    Assert.Empty(painel.dgImportacaoColetor.Rows);
                }
                finally
                {
                    clsGeralPainel.timerVerificaAPI?.Stop();
                    selecao.Close();
                    BaseModel.ExecutaQueryDT("drop table if exists log951fin2508, log951cfe2508");
                    BaseModel.ExecutaQueryDT("delete from wslinear_processamento where loja = 951");
                }
            }
        }
    }
}
