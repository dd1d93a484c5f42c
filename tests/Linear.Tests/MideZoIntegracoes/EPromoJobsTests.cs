using System;
using System.Linq;
using LinearMonitorCommons.Model;
using Xunit;
using Linear.Tests.ZenriVanIntegracoes;
using static Linear.Tests.MideZo.MonitorTestes;

namespace Linear.Tests.MideZoIntegracoes
{
    /// <summary>
    /// The SGWeb app-promotion jobs (E-Promo) through the dispatcher, with login_sgweb pointing at
    /// a 127.0.0.1 listener and queue rows of store 960.
    /// </summary>
    [Collection("MideZo monitor")]
    public class EPromoJobsTests
    {
        private const string Codigo = "0123456789abcdef0123456789abcdef0960";

        public EPromoJobsTests()
        {
            Iniciar();
            if (!BaseModel.TabelaExiste("promocao_app_sgweb")) global::MideZo.Migration.Executar();
        }

        [Fact]
        public void ExportarPromocao_EnviaAInclusaoEAExclusaoComTokenETiraAsLinhasDaFila()
        {
            const string json = "{\"cnpjEmpresa\":\"96000000000191\",\"numero\":960001,\"precoPromocao\":4.99}";
            using (var epromo = new ServidorLocal(caminho =>
                caminho.EndsWith("token-api") ? "{\"content\":{\"token\":\"tk-epromo\",\"validoDe\":\"2026-01-01T00:00:00\",\"validoAte\":\"2026-01-02T00:00:00\",\"expiraEm\":60}}" : "{}"))
            {
                Sql("delete from login_sgweb");
                Sql($"insert into login_sgweb (url_base, usuario, senha, usa_epromo) values ('{epromo.BaseUrl}', '{Codigo}', 'senha960', 1)");
                // The token is kept for the whole process: this run asks the listener for its own,
                // and leaves none behind.
                global::MideZo.Model.SGWeb.Autenticacao.Token.Chave = null;
                Sql("delete from promocao_app_sgweb where promocao_empresa = 960");
                Sql("delete from promocao_app_sgweb_logs where promocao_empresa = 960");
                Sql("delete from promocoes_epromo where es1b_id in (960001, 960002)");
                Sql("insert into promocoes_epromo (es1b_id) values (960002)");
                Sql($"insert into promocao_app_sgweb (operacao, promocao_codigo, promocao_empresa, json, data_hora_integracao, entidade, liberado_para_integracao) values (1, 960001, 960, '{json}', now(), 'PROMOCAO_APP', 1), (2, 960002, 960, null, now(), 'PROMOCAO_APP', 1)");
                var inicio = DateTime.Now.AddSeconds(-1);
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.SGWeb.AppPromocao.ExportarPromocao>();

                    Assert.False(linha.PossuiErro, linha.MensagemErro);
                    Assert.False(linha.EmExecucao);
                    Assert.True(linha.DataUltimaExecucao >= inicio);
                    Assert.Contains(Codigo, epromo.Recebidas.Single(r => r.Caminho == "/seguranca/autenticacao/token-api").Corpo);
                    var inclusao = epromo.Recebidas.Single(r => r.Caminho == "/app/promocao-etl");
                    Assert.Equal("POST", inclusao.Metodo);
                    Assert.Equal("Bearer tk-epromo", inclusao.Autorizacao);
                    Assert.Equal(json, inclusao.Corpo);
                    var exclusao = epromo.Recebidas.Single(r => r.Caminho == "/app/promocao-etl/960002");
                    Assert.Equal("DELETE", exclusao.Metodo);
                    Assert.Equal("Bearer tk-epromo", exclusao.Autorizacao);
                    Assert.Equal(0L, Convert.ToInt64(Valor("select count(*) from promocao_app_sgweb where promocao_empresa = 960")));
                    Assert.Equal("960001", Convert.ToString(Valor("select group_concat(es1b_id) from promocoes_epromo where es1b_id in (960001, 960002)")));
                    Assert.Equal(2L, Convert.ToInt64(Valor("select count(*) from promocao_app_sgweb_logs where promocao_empresa = 960 and codigo_retorno = 200 and data_requisicao = curdate()")));
                }
                finally
                {
                    Sql("delete from promocao_app_sgweb where promocao_empresa = 960");
                    Sql("delete from promocao_app_sgweb_logs where promocao_empresa = 960");
                    Sql("delete from promocoes_epromo where es1b_id in (960001, 960002)");
                    Sql("delete from login_sgweb");
                    global::MideZo.Model.SGWeb.Autenticacao.Token.Chave = null;
                }
            }
        }

        [Fact]
        public void EnviarVendas_EnviaAVendaComCpfDoMesComTokenEMarcaComoEnviada()
        {
            var hoje = DateTime.Today;
            string mov = $"mov960estoque{hoje:MMyy}", venda = $"log960venda{hoje:MMyy}", fin = $"log960fin{hoje:yyMM}";
            using (var epromo = new ServidorLocal(caminho =>
                caminho.EndsWith("token-api") ? "{\"content\":{\"token\":\"tk-vendas\",\"validoDe\":\"2026-01-01T00:00:00\",\"validoAte\":\"2026-01-02T00:00:00\",\"expiraEm\":60}}" : "{}"))
            {
                Sql("delete from login_sgweb");
                Sql($"insert into login_sgweb (url_base, usuario, senha, usa_epromo) values ('{epromo.BaseUrl}', '{Codigo}', 'senha960', 1)");
                global::MideZo.Model.SGWeb.Autenticacao.Token.Chave = null;
                Sql("delete from integracao where id_integracao = 2");
                Sql($"insert into integracao (dtimplantacao, nome_integracao, filial, id_integracao, base_url, habilitado) values (curdate(), 'EPROMO', 960, 2, '{epromo.BaseUrl}', 1)");
                Sql("replace into empresa (emp_codigo, emp_razao, emp_fantasia, emp_cgc) values (960, 'LOJA 960', 'LOJA 960', '96000000000191')");
                Sql($"create table if not exists {mov} (id int)");
                EsquecerEmpresasComMovimento();
                Sql("replace into es1p (es1_cod, es1_desc, es1_codbarra) values (960001, 'ARROZ 5KG', '7891000960001')");
                Sql($"drop table if exists {venda}");
                Sql($"drop table if exists {fin}");
                Sql($"create table {venda} (tipo char(1), cupom char(6), data date, caixa char(3), item char(6), codbusca char(14) default '', quant decimal(16,5), prunit decimal(16,2), tributo char(3) default '', desconto decimal(16,5), tpdesc char(1) default '', total decimal(16,5), totdesc decimal(16,2) default 0, codprod int, familia int default 0, departamento int default 0, es1_prcompra decimal(16,5) default 0, es1_prcusto decimal(16,5) default 0, codcli int default 0, margem decimal(16,5) default 0, cmv decimal(16,5) default 0, vendedor smallint default 0, comanda int default 0, operador bigint, hora time, promo int default 0, comissao decimal(16,3) default 0, acrescimo decimal(16,3) default 0, es1_piscofins smallint default 1, reproccanc smallint default 0, mfd smallint default 0, criptografia longtext, codcomposto int default 0, es1_cstpis varchar(3) default '', pis_natreceita varchar(3) default '', consumidor char(14) default '', operador_atualizado tinyint, tipo_promo int default 0, promo_retroativo int default 0, datahoravendaitem datetime, datahoracancelamentoitem datetime, motivodesconto int default 0, estoque_estornado smallint default 0, estoque_baixado smallint default 0)");
                Sql($"insert into {venda} (tipo, cupom, data, caixa, item, quant, prunit, desconto, total, codprod, operador, hora, consumidor) values ('1', '000123', curdate(), '005', '001', 2, 5.00, 1.00, 9.00, 960001, 7, '10:20:30', '12345678909'), ('1', '000124', curdate(), '005', '001', 1, 5.00, 0, 5.00, 960001, 7, '10:25:00', '')");
                Sql("delete from logdesconto where empresa = 960");
                Sql("insert into logdesconto (empresa, data, caixa, cupom, item, tipo, vlr_desconto) values (960, curdate(), '005', '000123', '001', 7, 1.00)");
                Sql($"create table {fin} (cupom varchar(6), caixa varchar(3), data date, descricao varchar(20), valorliq decimal(12,2), desconto decimal(12,2))");
                Sql($"insert into {fin} values ('000123', '005', curdate(), 'DINHEIRO', 9.00, 0)");
                Sql("delete from epromo_logs where loja = 960");
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.SGWeb.AppPromocao.EnviarVendas>();

                    Assert.False(linha.PossuiErro, linha.MensagemErro);
                    // Only the sale with a customer's CPF goes to the app.
                    var envio = epromo.Recebidas.Single(r => r.Caminho == "/vendas/pdv-etl" && r.Corpo.Contains("96000000000191"));
                    Assert.Equal("POST", envio.Metodo);
                    Assert.Equal("Bearer tk-vendas", envio.Autorizacao);
                    var json = Newtonsoft.Json.Linq.JObject.Parse(envio.Corpo);
                    Assert.Equal("12345678909", (string)json["cpfCliente"]);
                    Assert.Equal(123, (int)json["numeroCupom"]);
                    Assert.Equal(5, (int)json["numeroCaixa"]);
                    Assert.Equal(1m, (decimal)json["totalDescontoExclusivo"]);
                    Assert.Equal("ARROZ 5KG", (string)json["produtos"][0]["descricaoVenda"]);
                    Assert.True((bool)json["produtos"][0]["descontoExclusivo"]);
                    Assert.Equal("DINHEIRO", (string)json["finalizadoras"][0]["descricao"]);
                    // The sale is marked as sent, so the next run leaves it.
                    Assert.Equal("POST 200 0 0", Valor("select concat(verbo_http, ' ', codigo_retorno, ' ', possui_erro, ' ', cancelamento) from epromo_logs where loja = 960 and caixa = '005' and cupom = '000123'"));
                    Assert.Equal(1L, Convert.ToInt64(Valor("select count(*) from epromo_logs where loja = 960")));
                }
                finally
                {
                    Sql($"drop table if exists {venda}");
                    Sql($"drop table if exists {fin}");
                    Sql($"drop table if exists {mov}");
                    EsquecerEmpresasComMovimento();
                    Sql("delete from logdesconto where empresa = 960");
                    Sql("delete from epromo_logs where loja = 960");
                    Sql("delete from integracao where id_integracao = 2");
                    Sql("delete from login_sgweb");
                    global::MideZo.Model.SGWeb.Autenticacao.Token.Chave = null;
                }
            }
        }
    }
}
