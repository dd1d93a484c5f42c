using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;
using CydeRo;
using CydeRo.Model;
using EvneNex.DB;
using EvneNex.Entities.Vendas;
using EvneNex.Model;
using Linear.Tests.LinearMonitorUITests;
using Xunit;

namespace Linear.Tests.CydeRoPainel
{
    /// <summary>
    /// The NFC-e monitor's row actions: a store's note found by the search, ticked in the grid and
    /// sent through the row menu, its dialogs answered as the user would, the WS calls answered by
    /// a local stand-in for the API.
    /// </summary>
    public partial class MonitorTests
    {
        /// <summary>
        /// The API on a free local port, set as the panel's WS address (the last row of
        /// wslinear_configuracoes) until disposed; answers each request with resposta(path, body).
        /// </summary>
        private sealed class ApiLocal : IDisposable
        {
            private readonly HttpListener servico = new HttpListener();
            public readonly string Url;
            public readonly ConcurrentQueue<string> Pedidos = new ConcurrentQueue<string>();

            public ApiLocal(Func<string, string, string> resposta)
            {
                Url = $"http://127.0.0.1:{Linear.Tests.DorveToApi.HostTests.PortaLivre()}";
                servico.Prefixes.Add(Url + "/");
                servico.Start();
                Task.Run(() =>
                {
                    while (servico.IsListening)
                    {
                        HttpListenerContext ctx;
                        try { ctx = servico.GetContext(); } catch (Exception) { return; }
                        string corpo = new StreamReader(ctx.Request.InputStream).ReadToEnd();
                        Pedidos.Enqueue(ctx.Request.Url.AbsolutePath + " " + corpo);
                        byte[] saida = Encoding.UTF8.GetBytes(resposta(ctx.Request.Url.AbsolutePath, corpo) ?? "null");
                        ctx.Response.ContentType = "application/json";
                        ctx.Response.OutputStream.Write(saida, 0, saida.Length);
                        ctx.Response.Close();
                    }
                });
                Apoio.Executa("insert into wslinear_configuracoes (base_url, habilitado, porta_liberada_no_firewall) values (@u, 1, 1)", ("@u", Url));
            }

            public string Pedido(string contem) => Pedidos.FirstOrDefault(p => p.Contains(contem));

            public void Dispose()
            {
                servico.Close();
                Apoio.Executa("delete from wslinear_configuracoes where base_url = @u", ("@u", Url));
            }
        }

        private static readonly DateTime DiaDasAcoes = new DateTime(2025, 8, 19);

        internal static string ChaveDaLoja(int loja, long numero) => $"3525080000000000019165000{loja:000}{numero:0000000000000000}";

        /// <summary>
        /// Seeds the store's NFC-e (caixa 9, serie 1) on DiaDasAcoes, finds it with the monitor's
        /// search, ticks its row and hands the panel and row to acao.
        /// </summary>
        private static void ComANotaMarcada(int loja, long numero, Action<FrmPainel, DataGridViewRow> acao, int status = 1, string protocolo = "")
        {
            var cultura = System.Threading.Thread.CurrentThread.CurrentCulture;
            Apoio.Inicia();
            var tabela = new wsLinear_arqs().CriarTabelaWsLinear(DiaDasAcoes);
            Apoio.Executa($"delete from {tabela} where loja = @l", ("@l", loja));
            Apoio.Executa("insert ignore into empresa (emp_codigo, emp_uf) values (@l, 'SP')", ("@l", loja.ToString()));
            new wsLinear_arqs
            {
                NomeTabela = tabela, data = DiaDasAcoes.ToString("yyyy-MM-dd"), datamov = DiaDasAcoes.ToString("yyyy-MM-dd"), hora = "11:00:00",
                NomeArq = "NFCe" + ChaveDaLoja(loja, numero), loja = loja, caixa = 9, serie = 1, num_nfce = numero, rv = numero, tipo_arq = 1,
                status_arq = status, WsCstat = 100, WsNProt_trans = protocolo, ChaveNFe = ChaveDaLoja(loja, numero)
            }.Gravar();

            using (var painel = new FrmPainel())
            {
                painel.Show();
                Application.DoEvents();
                using (new ContextoDaTela(painel))
                try
                {
                    PesquisarCaixaDoDia(painel, DiaDasAcoes, "9");

                    var grid = Controle<DataGridView>(painel, "DtgMonitor");
                    Assert.True(Espera(() => grid.Rows.Cast<DataGridViewRow>().Any(r => Convert.ToString(r.Cells["Filial"].Value) == loja.ToString())));
                    DataGridViewRow linha = grid.Rows.Cast<DataGridViewRow>().Single(r => Convert.ToString(r.Cells["Filial"].Value) == loja.ToString());
                    linha.Cells["Selecionados"].Value = true;
                    grid.CurrentCell = linha.Cells["Filial"];
                    acao(painel, linha);
                }
                finally
                {
                    clsGeralPainel.FecharAguarde = true;
                    clsGeralPainel.timerVerificaAPI?.Stop();
                    painel.Close();
                    System.Threading.Thread.CurrentThread.CurrentCulture = cultura;
                }
            }
        }

        /// <summary>
        /// Right-clicks the current row (the pointer over it, the menu opening reads the row) and
        /// clicks an item of the grid's row menu.
        /// </summary>
        private static void Menu(FrmPainel painel, string item)
        {
            var grid = Controle<DataGridView>(painel, "DtgMonitor");
            var celula = grid.GetCellDisplayRectangle(grid.CurrentCell.ColumnIndex, grid.CurrentRow.Index, false);
            var alvo = grid.PointToScreen(new System.Drawing.Point(celula.X + 2, celula.Y + 2));
            Cursor.Position = alvo;
            // The X server moves the pointer on its own time; the menu reads where it is.
            for (int i = 0; i < 50 && Control.MousePosition != alvo; i++) { Application.DoEvents(); System.Threading.Thread.Sleep(20); }
            Chama(painel, "ctxMenuDtg_Opening", grid.ContextMenuStrip, new System.ComponentModel.CancelEventArgs());
            Assert.True(grid.ContextMenuStrip.Enabled);
            grid.ContextMenuStrip.Items[item].PerformClick();
        }

        /// <summary>Clicks an item of the monitor's "Ações Selecionados" menu (it acts on the ticked rows).</summary>
        private static void Acoes(FrmPainel painel, string item)
            => ((ToolStrip)Controle<Control>(painel, "tsMenu")).Items.OfType<ToolStripDropDownButton>().Single().DropDownItems[item].PerformClick();

        /// <summary>Fills in a dialog of type T once, when the screen opens it, until disposed.</summary>
        private static IDisposable QuandoAbrir<T>(Action<T> preencher) where T : Form
        {
            var feitos = new HashSet<Form>();
            var timer = new Timer { Interval = 100 };
            timer.Tick += (s, e) =>
            {
                foreach (T f in Application.OpenForms.OfType<T>().Where(f => f.Visible && feitos.Add(f)).ToList())
                    preencher(f);
            };
            timer.Start();
            return timer;
        }

        [Fact]
        public void AcaoStatus_ConsultaAChaveDaLinhaNoServico()
        {
            string xml = "<retConsSitNFe xmlns='http://www.portalfiscal.inf.br/nfe' versao='4.00'><cStat>100</cStat><xMotivo>Autorizado o uso da NF-e</xMotivo></retConsSitNFe>";
            using (var api = new ApiLocal((caminho, corpo) => Newtonsoft.Json.JsonConvert.SerializeObject(new { TipoRetorno = "XML_CONSULTACHAVE", XmlRetorno = xml })))
                ComANotaMarcada(952, 61, (painel, linha) =>
                {
                    using (Apoio.RespondeMensagens(DialogResult.Yes))
                    {
                        Menu(painel, "mnuStatusSefaz");
                        Assert.True(Espera(() => api.Pedido(ChaveDaLoja(952, 61)) != null));
                    }
                    string pedido = api.Pedido(ChaveDaLoja(952, 61));
                    Assert.StartsWith("/api/WsNFCe/upload ", pedido);
                    Assert.Contains("\"TipoArquivo\":\"XML_CONSULTACHAVE\"", pedido);
                    Assert.Contains("\"strData\":\"2025-08-19\"", pedido);
                    Assert.Contains("\"RV\":\"61\"", pedido);
                });
        }

        [Fact]
        public void AcaoCancelar_PedeLiberacaoDoUsuarioEEnviaOCancelamentoComUsuarioEMotivo()
        {
            // Usuário 95301 (senha "ab12", guardada deslocada em 71) ligado ao operador 95301, que pode cancelar cupom.
            Apoio.Executa("replace into usuario (us_cod, us_nome, us_sigla, us_senha, operador, ativo) values (95301, 'TESTE 953', 'T953', @s, 95301, 1)", ("@s", "¨©xy"));
            Apoio.Executa("replace into operador (numero, nome, permissao) values (95301, 'TESTE 953', '0000001')");
            Apoio.Executa("replace into st_motivocancelamentopdv (tab_cod, tab_desc) values (953, 'TESTE 953 DESISTENCIA')");
            string venda = EvneNex.Services.NomesTabelaService.TabelaLogVenda(953, DiaDasAcoes);
            Apoio.Executa($"create table if not exists {venda} (cupom int, caixa int, loja int, data date)");
            Apoio.Executa($"delete from {venda} where loja = 953");
            Apoio.Executa($"insert into {venda} values (71, 9, 953, '2025-08-19')");
            try
            {
                using (var api = new ApiLocal((caminho, corpo) => "null"))
                    ComANotaMarcada(953, 71, (painel, linha) =>
                    {
                        using (Apoio.RespondeMensagens(DialogResult.Yes))
                        using (QuandoAbrir<LiberacaoUsuario>(liberacao =>
                        {
                            var usuario = Controle<ComboBox>(liberacao, "cboUsuario");
                            usuario.SelectedItem = usuario.Items.Cast<object>().First(i => i.ToString().StartsWith("TESTE 953"));
                            var motivo = Controle<ComboBox>(liberacao, "cboMotivo");
                            motivo.SelectedItem = motivo.Items.Cast<object>().First(i => i.ToString() == "TESTE 953 DESISTENCIA");
                            Controle<TextBox>(liberacao, "txtSenha").Text = "ab12";
                            Controle<Button>(liberacao, "btnConfirmar").PerformClick();
                        }))
                        {
                            Acoes(painel, "cancelarToolStripMenuItem");
                            Assert.True(Espera(() => api.Pedido(ChaveDaLoja(953, 71)) != null));
                            // Once the cancel is done, the window takes input again.
                            Assert.True(Espera(() => painel.Enabled && painel.Controls.Cast<Control>().All(c => c.Enabled)));
                        }
                        string pedido = api.Pedido(ChaveDaLoja(953, 71));
                        Assert.Contains("\"TipoArquivo\":\"XML_CANCELARNFCE\"", pedido);
                        Assert.Contains("\"ProtocoloNFCe\":\"135250000009531\"", pedido);
                        Assert.Contains("\"UsuarioCancelamento\":\"95301\"", pedido);
                        Assert.Contains("\"MotivoCancelamento\":\"953\"", pedido);
                    }, protocolo: "135250000009531");
            }
            finally
            {
                Apoio.Executa($"delete from {venda} where loja = 953");
            }
        }

        [Fact]
        public void AcaoCancelar_NotaCujaRespostaNaoSeLeNaoHerdaOCancelamentoDaNotaAnterior()
        {
            // Two ticked notes: store 963's (10h) is cancelled; the reply for store 964's (11h) has an empty XmlRetorno.
            Apoio.Executa("replace into usuario (us_cod, us_nome, us_sigla, us_senha, operador, ativo) values (95301, 'TESTE 953', 'T953', @s, 95301, 1)", ("@s", "¨©xy"));
            Apoio.Executa("replace into operador (numero, nome, permissao) values (95301, 'TESTE 953', '0000001')");
            Apoio.Executa("replace into st_motivocancelamentopdv (tab_cod, tab_desc) values (953, 'TESTE 953 DESISTENCIA')");
            Assert.True(DBHelper.CarregaConfiguracoes());
            string tabela = new wsLinear_arqs().CriarTabelaWsLinear(DiaDasAcoes);
            Apoio.Executa($"delete from {tabela} where loja = 963");
            Apoio.Executa("insert ignore into empresa (emp_codigo, emp_uf) values ('963', 'SP')");
            new wsLinear_arqs
            {
                NomeTabela = tabela, data = "2025-08-19", datamov = "2025-08-19", hora = "10:00:00", NomeArq = "NFCe" + ChaveDaLoja(963, 62), loja = 963, caixa = 9, serie = 1,
                num_nfce = 62, rv = 62, tipo_arq = 1, status_arq = 1, WsCstat = 100, WsNProt_trans = "135250000009631", ChaveNFe = ChaveDaLoja(963, 62)
            }.Gravar();
            foreach (var (loja, cupom) in new[] { (963, 62), (964, 63) })
            {
                string venda = EvneNex.Services.NomesTabelaService.TabelaLogVenda(loja, DiaDasAcoes);
                Apoio.Executa($"create table if not exists {venda} (cupom int, caixa int, loja int, data date)");
                Apoio.Executa($"delete from {venda} where loja = {loja}");
                Apoio.Executa($"insert into {venda} values ({cupom}, 9, {loja}, '2025-08-19')");
            }
            string evento = "<retEnvEvento versao=\"1.00\"><idLote>1</idLote><cStat>128</cStat><xMotivo>Lote processado</xMotivo><retEvento versao=\"1.00\">" +
                            "<infEvento><cStat>135</cStat><xMotivo>Evento registrado</xMotivo></infEvento></retEvento></retEnvEvento>";
            var textos = new List<string>();
            try
            {
                using (var api = new ApiLocal((caminho, corpo) => Newtonsoft.Json.JsonConvert.SerializeObject(new { RetXML = "", XmlRetorno = corpo.Contains(ChaveDaLoja(963, 62)) ? evento : "" })))
                    ComANotaMarcada(964, 63, (painel, linha) =>
                    {
                        Controle<DataGridView>(painel, "DtgMonitor").Rows.Cast<DataGridViewRow>().Single(r => Convert.ToString(r.Cells["Filial"].Value) == "963").Cells["Selecionados"].Value = true;
                        using (GuardaMensagens(textos, DialogResult.Yes))
                        using (QuandoAbrir<LiberacaoUsuario>(liberacao =>
                        {
                            var usuario = Controle<ComboBox>(liberacao, "cboUsuario");
                            usuario.SelectedItem = usuario.Items.Cast<object>().First(i => i.ToString().StartsWith("TESTE 953"));
                            var motivo = Controle<ComboBox>(liberacao, "cboMotivo");
                            motivo.SelectedItem = motivo.Items.Cast<object>().First(i => i.ToString() == "TESTE 953 DESISTENCIA");
                            Controle<TextBox>(liberacao, "txtSenha").Text = "ab12";
                            Controle<Button>(liberacao, "btnConfirmar").PerformClick();
                        }))
                        {
                            Acoes(painel, "cancelarToolStripMenuItem");
                            Assert.True(Espera(() => api.Pedido(ChaveDaLoja(964, 63)) != null));
                            Assert.True(Espera(() => painel.Enabled && painel.Controls.Cast<Control>().All(c => c.Enabled)));
                        }
                        Assert.NotNull(api.Pedido(ChaveDaLoja(963, 62)));
                    }, protocolo: "135250000009641");
            }
            finally
            {
                foreach (int loja in new[] { 963, 964 })
                    Apoio.Executa($"delete from {EvneNex.Services.NomesTabelaService.TabelaLogVenda(loja, DiaDasAcoes)} where loja = {loja}");
            }
            Assert.DoesNotContain(textos, t => t.Contains(ChaveDaLoja(964, 63) + ") foi cancelada"));
        }

        [Fact]
        public void AcaoResolverPendente_PedeAoServicoAVerificacaoDaChavePendente()
        {
            using (var api = new ApiLocal((caminho, corpo) => "null"))
                ComANotaMarcada(954, 81, (painel, linha) =>
                {
                    using (Apoio.RespondeMensagens(DialogResult.Yes))
                    {
                        Menu(painel, "mnuPendentes");
                        Assert.True(Espera(() => api.Pedido(ChaveDaLoja(954, 81)) != null));
                    }
                    string pedido = api.Pedido(ChaveDaLoja(954, 81));
                    Assert.Contains("\"TipoArquivo\":\"XML_PEND_CHAVE\"", pedido);
                    Assert.Contains("\"NumINI\":\"81\"", pedido);
                    Assert.Contains("\"strData\":\"2025-08-19\"", pedido);
                }, status: 3);
        }

        [Fact]
        public void AcaoReprocessarRV_EnviaORVDaLinhaAoSupervisor()
        {
            using (var api = new ApiLocal((caminho, corpo) => "null"))
                ComANotaMarcada(955, 91, (painel, linha) =>
                {
                    using (Apoio.RespondeMensagens(DialogResult.Yes))
                    {
                        Menu(painel, "reprocessarRVToolStripMenuItem");
                        Assert.True(Espera(() => api.Pedido(ChaveDaLoja(955, 91)) != null));
                    }
                    string pedido = api.Pedido(ChaveDaLoja(955, 91));
                    Assert.Contains("\"TipoArquivo\":\"RV_REPROCESSAR_SUPERVISOR\"", pedido);
                    Assert.Contains("\"RV\":\"91\"", pedido);
                    Assert.Contains("\"Caixa\":\"9\"", pedido);
                });
        }

        [Fact]
        public void AcaoRecriarXMLNoPDV_PedeARecriacaoDoNumeroAoCaixaAtivo()
        {
            // Caixa 9 da loja 956 ativo, com o driver numa versão que já recria arquivos (20.05.01 ou acima).
            Apoio.Executa("replace into cadecf (filial, caixa, tipo, ecf_cessado) values (956, 9, 3, 0)");
            Apoio.Executa("replace into wslinear_cxlive (caixa, loja, datahora, IpCaixa, ver_driverdll) values (9, 956, now(), '127.0.0.9', '20.06.00.01')");
            using (var api = new ApiLocal((caminho, corpo) => "null"))
                ComANotaMarcada(956, 95, (painel, linha) =>
                {
                    using (Apoio.RespondeMensagens(DialogResult.OK))
                    {
                        Menu(painel, "recriarXMLPDVToolStripMenuItem1");
                        Assert.True(Espera(() => api.Pedido("RECRIARARQUIVO_INSERIR") != null));
                    }
                    string pedido = api.Pedido("RECRIARARQUIVO_INSERIR");
                    Assert.StartsWith("/api/RecriarArquivo/upload ", pedido);
                    Assert.Contains("\"numeroInicial\":95", pedido);
                    Assert.Contains("\"dataInicio\":\"2025-08-19\"", pedido);
                });
        }

        [Fact]
        public void AcaoVisualizarXML_AbreOXMLQueOServicoDevolve()
        {
            string chave = ChaveDaLoja(958, 97);
            string xml = "<nfeProc xmlns=\"http://www.portalfiscal.inf.br/nfe\"><NFe><infNFe Id=\"NFe" + chave + "\"><ide><nNF>97</nNF></ide></infNFe></NFe></nfeProc>";
            using (var api = new ApiLocal((caminho, corpo) => Newtonsoft.Json.JsonConvert.SerializeObject(new[] {
                       new { File = xml, FileName = "NFe" + chave + "-procNFe.xml.009", ContentType = "application/text" } })))
                ComANotaMarcada(958, 97, (painel, linha) =>
                {
                    using (Apoio.RespondeMensagens(DialogResult.OK))
                    {
                        Menu(painel, "visualizarXMLToolStripMenuItem");
                        Assert.True(Espera(() => Application.OpenForms.OfType<FrmVisualizarcs>().Any()));
                    }
                    FrmVisualizarcs visualizador = Application.OpenForms.OfType<FrmVisualizarcs>().Single();
                    try
                    {
                        Assert.Contains("WSCONS_EXPORTNFCE", api.Pedido("/api/Painel/upload"));
                        Assert.Contains("<nNF>97</nNF>", visualizador.txtConteudo.Text);
                        Assert.EndsWith("NFe" + chave + "-procNFe.xml", visualizador.Text);
                    }
                    finally
                    {
                        visualizador.Close();
                    }
                });
        }

        [Fact]
        public void AcaoExportarXML_GravaNaPastaEscolhidaOXmlQueOServicoDevolve()
        {
            string chave = ChaveDaLoja(957, 99);
            string xml = "<nfeProc><chNFe>" + chave + "</chNFe></nfeProc>";
            string pasta = Path.Combine(Path.GetTempPath(), "cydero_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(pasta);
            string arquivo = Path.Combine(pasta, "NFe" + chave + "-procNFe.xml.009");
            try
            {
                using (var api = new ApiLocal((caminho, corpo) => corpo.Contains("WSCONS_EXPORTNFCE") ? Newtonsoft.Json.JsonConvert.SerializeObject(new[] {
                           new { File = xml, FileName = "NFe" + chave + "-procNFe.xml.009", ContentType = "application/text" } }) : "null"))
                    ComANotaMarcada(957, 99, (painel, linha) =>
                    {
                        // Yes to the copy and to the till number as the extension; the folder picked is pasta.
                        using (Apoio.RespondeMensagens(DialogResult.Yes))
                        using (QuandoAbrir<Form>(dialogo =>
                        {
                            if (dialogo.GetType().Name != "DialogForm") return;
                            ((FolderBrowserDialog)typeof(FrmPainel).GetField("opDir", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Public).GetValue(painel)).SelectedPath = pasta;
                            dialogo.DialogResult = DialogResult.OK;
                        }))
                        {
                            Menu(painel, "mnuRecriarXML");
                            Assert.True(Espera(() => File.Exists(arquivo) && File.ReadAllText(arquivo).Contains(xml)));
                        }
                        Assert.Contains(chave, api.Pedido("WSCONS_EXPORTNFCE"));
                    });
            }
            finally
            {
                Directory.Delete(pasta, true);
            }
        }

        [Fact]
        public void SenhaLinear_RecusadaNaoGravaAPastaRXDaLoja()
        {
            // Editing a store's setting on the server (VelriVel.ini's provider is this machine)
            // asks the daily "Senha Linear" (a licence check): its stand-in refuses every
            // password, so the old value stays on screen and in the table.
            Apoio.Inicia();
            Apoio.Executa("delete from wslinear_configuracoes_lojas where loja = 955");
            Apoio.Executa("insert into wslinear_configuracoes_lojas (loja, rx) values (955, '/tmp/rx955')");
            using (var painel = new FrmPainel())
            {
                painel.Show();
                Application.DoEvents();
                try
                {
                    var grid = Controle<DataGridView>(painel, "grdConfigEmpresa");
                    for (Control pagina = grid; pagina.Parent != null; pagina = pagina.Parent)
                        if (pagina is TabPage aba) ((TabControl)aba.Parent).SelectedTab = aba;
                    Application.DoEvents();
                    Chama(painel, "Carregar_Configuracoes_Empresa");
                    DataGridViewRow loja = grid.Rows.Cast<DataGridViewRow>().First(r => Convert.ToString(r.Cells[1].Value) == "955");
                    grid.CurrentCell = loja.Cells[2];
                    Chama(painel, "grdConfigEmpresa_CellClick", grid, new DataGridViewCellEventArgs(2, loja.Index));

                    bool pedida = false;
                    using (Apoio.RespondeMensagens(DialogResult.OK))
                    using (QuandoAbrir<Form>(senha =>
                    {
                        TextBox campo = senha.Controls.OfType<TextBox>().SingleOrDefault();
                        if (senha.Text != "WSLinear" || campo == null) return; // the password prompt, not a message box
                        pedida = true;
                        campo.Text = "123456";
                        senha.Controls.OfType<Button>().Single(b => b.DialogResult == DialogResult.OK).PerformClick();
                    }))
                        loja.Cells[2].Value = "/tmp/outra955";

                    Assert.True(pedida);
                    Assert.Equal("/tmp/rx955", loja.Cells[2].Value);
                    Assert.Equal("/tmp/rx955", Apoio.Valor("select rx from wslinear_configuracoes_lojas where loja = 955"));
                }
                finally
                {
                    clsGeralPainel.timerVerificaAPI?.Stop();
                    painel.Close();
                    Apoio.Executa("delete from wslinear_configuracoes_lojas where loja = 955");
                }
            }
        }
    }
}
