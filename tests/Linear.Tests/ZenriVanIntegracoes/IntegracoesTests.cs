using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using RenveLio.Logging;
using SimpleInjector;
using Xunit;
using ZenriVan.Interfaces.CresceVendas;
using ZenriVan.Interfaces.iDever;
using ZenriVan.Interfaces.NpsFrenteDeLoja;
using ZenriVan.Interfaces.SmartTEF;
using ZenriVan.Models.CresceVendas.V2;
using IDever = ZenriVan.Models.iDever.Requests;
using ZenriVan.Models.SmartTEF;
using ZenriVan.Services.Mercafacil;

namespace Linear.Tests.ZenriVanIntegracoes
{
    public class IntegracoesTests
    {
        // Como o DorveTo monta o contêiner (Startup.ConfigurarDI)
        private static Container Conteiner()
        {
            var container = new Container();
            container.Options.EnableAutoVerification = false;
            container.Options.ResolveUnregisteredConcreteTypes = true;
            var pasta = Path.Combine(Path.GetTempPath(), "zenrivan-testes");
            container.Register<IGalnoNor>(() => new Logger(new GalnoNorConfiguration { CaminhoArquivo = pasta }), Lifestyle.Transient);
            ZenriVan.Setup.Registrar(container);
            return container;
        }

        private static string TabelaMes(int filial, string integracao) => $"log{filial:000}{integracao}{DateTime.Now:yyMM}";

        [Fact]
        public async Task CresceVendas_IniciarTransacao_EnviaCarrinhoAoServidorDaIntegracaoEGravaTransacao()
        {
            const int filial = 911;
            var shopId = Guid.NewGuid().ToString();
            using (var servidor = new ServidorLocal("{\"response\":{\"shop_id\":\"" + shopId + "\",\"discounts\":{\"products\":[],\"subtotal\":10.5}}}"))
            {
                Banco.Integracao("CRESCEVENDAS", filial, "2", servidor.BaseUrl, "loja@teste.local", "token-cv");
                var servico = Conteiner().GetInstance<ICresceVendasTransacoesService>();

                var resposta = await servico.IniciarTransacao(new CarrinhoDto { Registro = "12345678909", Itens = new List<ItemDto>() }, "000123", "007", filial);

                Assert.Equal(shopId, resposta.ShopId);
                var req = Assert.Single(servidor.Recebidas);
                Assert.Equal("POST", req.Metodo);
                Assert.Equal("/admin/api/v2/shops", req.Caminho);
                Assert.Equal("loja@teste.local", req.Cabecalhos["X-AdminUser-Email"]);
                Assert.Equal("token-cv", req.Cabecalhos["X-AdminUser-Token"]);
                Assert.Equal("12345678909", (string)JObject.Parse(req.Corpo)["registration"]);
                var linha = Assert.Single(Banco.Ler($"select * from {TabelaMes(filial, "crescevendas")} where id = @id", ("@id", shopId)));
                Assert.Equal("000123", linha["rv"]);
                Assert.Equal("007", linha["caixa"]);
                Assert.Equal("12345678909", linha["cpf"]);
                Assert.Equal(0, Convert.ToInt32(linha["possui_erro"]));
            }
        }

        [Fact]
        public async Task CresceVendas_IniciarTransacao_RecusadaPeloServidor_GravaTransacaoComErro()
        {
            const int filial = 915;
            var rv = new Random().Next(100000, 999999).ToString();
            using (var servidor = new ServidorLocal("{\"errors\":\"loja inválida\"}", 422))
            {
                Banco.Integracao("CRESCEVENDAS", filial, "2", servidor.BaseUrl, "loja@teste.local", "token-cv");
                var servico = Conteiner().GetInstance<ICresceVendasTransacoesService>();

                var erro = await Assert.ThrowsAsync<ZenriVan.Exceptions.HttpPostException>(() =>
                    servico.IniciarTransacao(new CarrinhoDto { Registro = "12345678909", Itens = new List<ItemDto>() }, rv, "007", filial));

                Assert.Equal((System.Net.HttpStatusCode)422, erro.GenericResponse.StatusCode);
                var linha = Assert.Single(Banco.Ler($"select * from {TabelaMes(filial, "crescevendas")} where rv = @rv", ("@rv", rv)));
                Assert.Equal(1, Convert.ToInt32(linha["possui_erro"]));
            }
        }

        [Fact]
        public async Task Mercafacil_StartTransaction_EnviaClienteComTokenEGravaTransacao()
        {
            const int filial = 912;
            using (var servidor = new ServidorLocal("{\"transaction_id\":\"mf-1\",\"should_display_message\":false}"))
            {
                Banco.Integracao("MERCAFACIL", filial, "2.2", servidor.BaseUrl, "", "token-mf");

                var resposta = await new MercaFacilTransacoesService(filial).StartTransaction(filial, "3.1", new ZenriVan.Models.Mercafacil.Cliente { Cpf = "12345678909", Telefone = "11999990000" }, "007", "000456");

                Assert.Equal("mf-1", resposta.TransactionId);
                var req = Assert.Single(servidor.Recebidas);
                Assert.Equal("/api/v2.2/transaction/start", req.Caminho);
                Assert.Equal("Bearer token-mf", req.Cabecalhos["Authorization"]);
                Assert.Equal("007", req.Cabecalhos["pdv-code"]);
                Assert.Equal("3.1", req.Cabecalhos["pdv-version"]);
                var corpo = JObject.Parse(req.Corpo);
                Assert.Equal("12345678909", (string)corpo["Cliente"]["document_no"]);
                var id = (string)corpo["TransactionIdGenerated"];
                var linha = Assert.Single(Banco.Ler($"select * from {TabelaMes(filial, "mercafacil")} where id = @id", ("@id", id)));
                Assert.Equal("000456", linha["rv"]);
                Assert.Equal("007", linha["caixa"]);
                Assert.Single(Banco.Ler("select * from mercafacil_transacoes_id where id = @id", ("@id", id)));
            }
        }

        [Fact]
        public async Task Mercafacil_ConfirmTransactionCancelled_TransacaoIniciadaNoMesAnterior_CancelaNaTabelaDoMesDela()
        {
            const int filial = 908;
            var id = Guid.NewGuid();
            var mesAnterior = DateTime.Today.AddMonths(-1);
            Banco.Integracao("MERCAFACIL", filial, "2.2", "http://127.0.0.1:18110/", "", "token-mf");
            Assert.True(new ZenriVan.Repositories.Mercafacil.MercafacilTransacoesRepository().GravarId(id, "007", "000458", mesAnterior, filial));
            new ZenriVan.Repositories.TransacoesRepository(ZenriVan.Enums.TipoIntegracao.MERCAFACIL).CriarTransacao(new ZenriVan.Models.Transacao { Id = id.ToString(), Rv = "000458", Caixa = "007", Loja = filial, Data = mesAnterior, Status = 3, DataRequisicao = mesAnterior });

            await new MercaFacilTransacoesService(filial).ConfirmTransactionCancelled(filial, id.ToString(), ZenriVan.Enums.TipoCancelamento.Normal);

            var linha = Assert.Single(Banco.Ler($"select * from log{filial:000}mercafacil{mesAnterior:yyMM} where id = @id", ("@id", id.ToString())));
            Assert.Equal((int)ZenriVan.Enums.Mercafacil.StatusTransacao.Cancel, Convert.ToInt32(linha["status"]));
        }

        [Fact]
        public void Controle_Tentativas_TodasFalham_RelancaOErroDaUltima()
        {
            var chamadas = 0;

            var erro = Assert.Throws<InvalidOperationException>(() => new ZenriVan.Repositories.ControleRepository().Tentativas(3, () => throw new InvalidOperationException("falha " + ++chamadas), null));

            Assert.Equal("falha 3", erro.Message);
        }

        [Fact]
        public void Controle_BuscarControle_DataDeExportacaoNula_DevolveOControle()
        {
            var repositorio = new ZenriVan.Repositories.ControleRepository();
            repositorio.CriarControle("zenrivan_teste_controle");
            Banco.Executar("replace into zenrivan_teste_controle (filial, possui_erro) values (909, 1)");
            try { Assert.True(repositorio.BuscarControle("zenrivan_teste_controle", 909).PossuiErro); }
            finally { Banco.Executar("drop table zenrivan_teste_controle"); }
        }

        public class FilaValor { public int Loja { get; set; } public decimal Valor { get; set; } }

        [Fact]
        public void Fila_InserirItemFila_ValorComCentavos_GravaOsCentavos()
        {
            var cultura = Thread.CurrentThread.CurrentCulture;
            var fila = new ZenriVan.Repositories.FilaRepository<FilaValor>();
            var nome = fila.CriarFila(ZenriVan.Enums.TipoFila.pendentes, ZenriVan.Enums.TipoIntegracao.IDEVER, "testevalor");
            try
            {
                Thread.CurrentThread.CurrentCulture = new CultureInfo("pt-BR");
                fila.InserirItemFila(nome, new FilaValor { Loja = 909, Valor = 15.90m }, "", "");
                Assert.Equal(15.90m, Convert.ToDecimal(Assert.Single(Banco.Ler($"select valor from {nome}"))["valor"]));
            }
            finally { Thread.CurrentThread.CurrentCulture = cultura; fila.ApagarFila(nome); }
        }

        [Fact]
        public void Mercafacil_BuscarUltimaDataPeriodo_MesFinalSemVendas_DevolveAUltimaVendaDoMesAnterior()
        {
            const int filial = 909;
            var venda = DateTime.Today.AddMonths(-1).AddHours(10);
            var tabelas = new[] { $"log{filial}venda{venda:MMyy}", $"log{filial}venda{DateTime.Today:MMyy}" };
            foreach (var t in tabelas) Banco.Executar($"create table {t} (loja int, data date, hora varchar(8), tipo int)");
            try
            {
                Banco.Executar($"insert into {tabelas[0]} values ({filial}, @d, '10:00:00', 1)", ("@d", venda.Date));
                var metodo = typeof(ZenriVan.Models.Mercafacil.CupomDto).GetMethod("BuscarUltimaDataPeriodo", BindingFlags.NonPublic | BindingFlags.Static);
                Assert.Equal(venda, (DateTime?)metodo.Invoke(null, new object[] { filial, venda.AddDays(-1), DateTime.Now, true }));
            }
            finally { foreach (var t in tabelas) Banco.Executar($"drop table {t}"); }
        }

        [Fact]
        public void Mercafacil_InserirCanceladoFilaEnviados_GravaNaFilaDeEnviadosDoMes()
        {
            var cancelamento = new ZenriVan.Models.Mercafacil.Cancelamento { Coupon = $"LJ909DT{DateTime.Today:yyyy-MM-dd}CX7RV{new Random().Next(100000, 999999)}", DataHora = DateTime.Today };
            var tipo = typeof(ZenriVan.Models.Mercafacil.Cancelamento).Assembly.GetType("ZenriVan.Repositories.Mercafacil.MercafacilCargasRepository");

            tipo.GetMethod("InserirCanceladoFilaEnviados").Invoke(Activator.CreateInstance(tipo, true), new object[] { cancelamento, 909 });

            var pendentes = Banco.Executar($"delete from {new ZenriVan.Services.NomesTabelaService().TabelaMercafacilCancelamentosPendentes()} where coupon = @c", ("@c", cancelamento.Coupon));
            Assert.Equal(1, Banco.Executar($"delete from mercafacil{DateTime.Today:MMyy}_cancelamentos_enviados where coupon = @c", ("@c", cancelamento.Coupon)));
            Assert.Equal(0, pendentes);
        }

        [Fact]
        public void IDever_Identificar_ConsultaPessoaComCredenciaisNaUrlEGravaTransacao()
        {
            const int filial = 913;
            var id = Guid.NewGuid().ToString();
            using (var servidor = new ServidorLocal("{\"statusCode\":200,\"message\":\"ok\",\"data\":{\"nomeRazao\":\"Cliente Teste\",\"cpfCnpj\":\"12345678909\",\"idPessoa\":77}}"))
            {
                Banco.Integracao("IDEVER", filial, "1", servidor.BaseUrl, "app-1", "segredo-1");
                var servico = Conteiner().GetInstance<IIDeverTransacoesService>();

                var resposta = servico.Identificar("12345678909", "000789", "007", filial, id);

                Assert.Equal(77, resposta.Data.IdPessoa);
                var req = Assert.Single(servidor.Recebidas);
                Assert.Equal("GET", req.Metodo);
                Assert.Equal("/pessoa/cpf/12345678909?appid=app-1&appsecret=segredo-1", req.Caminho);
                var linha = Assert.Single(Banco.Ler($"select * from {TabelaMes(filial, "idever")} where id = @id", ("@id", id)));
                Assert.Equal("000789", linha["rv"]);
                Assert.Equal("12345678909", linha["cpf"]);
            }
        }

        [Fact]
        public void IDever_CancelamentoCashback_PostaNaRotaDeCancelamentoDoResgate()
        {
            const int filial = 913;
            var id = Guid.NewGuid().ToString();
            using (var servidor = new ServidorLocal("{\"statusCode\":200,\"message\":\"ok\",\"data\":{\"idPessoa\":77}}"))
            {
                Banco.Integracao("IDEVER", filial, "1", servidor.BaseUrl, "app-1", "segredo-1");
                var servico = Conteiner().GetInstance<IIDeverTransacoesService>();
                servico.Identificar("12345678909", "000791", "007", filial, id);

                servico.CancelamentoCashback(new IDever.CancelamentoCashbackDto { CpfCnpj = "12345678909", IdTransacao = "tr-1" }, "12345678909", "000791", "007", filial, id);

                Assert.Equal("/cashback/resgate/cancelar?appid=app-1&appsecret=segredo-1", servidor.Recebidas.Last().Caminho);
            }
        }

        [Fact]
        public void Integracao_CarregarESalvar_MantemNomeVersaoEIdDaIntegracao()
        {
            const int filial = 916;
            Banco.Executar("delete from integracao where filial = @f", ("@f", filial));
            Banco.Integracao("CRESCEVENDAS", filial, "2", "http://127.0.0.1:18110/", "loja@teste.local", "token-cv");
            var repositorio = Conteiner().GetInstance<ZenriVan.Interfaces.IIntegracaoRepository>();

            repositorio.SalvarIntegracao(repositorio.CarregarIntegracao(ZenriVan.Enums.TipoIntegracao.CRESCEVENDAS, filial, "2"));

            var linha = Assert.Single(Banco.Ler("select * from integracao where filial = @f", ("@f", filial)));
            Banco.Executar("delete from integracao where filial = @f", ("@f", filial));
            Assert.Equal("CRESCEVENDAS", linha["nome_integracao"]);
            Assert.Equal("2", linha["versao"]);
            Assert.Equal(17, Convert.ToInt32(linha["id_integracao"]));
        }

        [Fact]
        public void IDever_ConclusaoVenda_GravaCadaVoucherECadaDescontoDaVenda()
        {
            const int filial = 913;
            var id = Guid.NewGuid().ToString();
            var servico = Conteiner().GetInstance<IIDeverTransacoesService>();
            var conclusao = new IDever.ConclusaoVendaDto
            {
                Rv = "000790", Data = DateTime.Today, Caixa = 7,
                VouchersUtilizados = new List<IDever.CupomDto.VoucherUtilizado> { new IDever.CupomDto.VoucherUtilizado { IdPromocao = 1, Voucher = "V913A" }, new IDever.CupomDto.VoucherUtilizado { IdPromocao = 2, Voucher = "V913B" } },
                Descontos = new List<IDever.CupomItemDto.Desconto> { new IDever.CupomItemDto.Desconto { Tipo = "CLUBE", Valor = 1.5m }, new IDever.CupomItemDto.Desconto { Tipo = "CUPOM", Valor = 2m } }
            };

            Assert.True(servico.ProcessarConclusaoVenda(conclusao, id, filial));

            Assert.Equal(new[] { "V913A", "V913B" }, Banco.Ler("select voucher from vouchers_idever where id = @id order by voucher", ("@id", id)).Select(l => (string)l["voucher"]));
            Assert.Equal(new[] { "CLUBE", "CUPOM" }, Banco.Ler("select tipo from descontos_idever where id = @id order by tipo", ("@id", id)).Select(l => (string)l["tipo"]));
        }

        [Fact]
        public void SmartTefENps_GravamVendaCancelamentoEAvaliacoesNoBancoLocal()
        {
            const int filial = 914;
            var cupom = new Random().Next(1000, 99999).ToString();
            var container = Conteiner();
            var smartTef = container.GetInstance<ISmartTefService>();
            var venda = new TransacaoSmartTEF { Filial = filial, Cupom = cupom, Caixa = "007", ValorTotalVenda = "15.90", StatusTransacao = 1, Data = DateTime.Today.ToString("yyyy-MM-dd"), Operador = "12" };

            Assert.True(smartTef.ConcluirTranscao(venda));
            venda.CancelarTransacao = true;
            Assert.True(smartTef.CancelarTranscao(venda));

            var linha = Assert.Single(Banco.Ler("select * from smarttef_vendas where filial = @f and cupom = @c", ("@f", filial), ("@c", cupom.PadLeft(6, '0'))));
            Banco.Executar("delete from smarttef_vendas where filial = @f and cupom = @c", ("@f", filial), ("@c", cupom.PadLeft(6, '0')));
            Assert.Equal(15.9m, Convert.ToDecimal(linha["valor"]));
            Assert.Equal("12", linha["operador"]);
            Assert.Equal(1, Convert.ToInt32(linha["excluir"]));

            var guid = Guid.NewGuid().ToString();
            var avaliacao = new ZenriVan.Models.NpsFrenteDeLoja.NpsFrenteDeLoja { Guid = guid, Loja = filial, Data = DateTime.Today.ToString("yyyy-MM-dd"), Cupom = "000321", Caixa = "007", Descricao = "Atendimento", PontuacaoEscolhida = 9, PontuacaoNps = 8.5m, NomeAplicacao = "PDV" };
            var nps = container.GetInstance<INpsFrenteDeLojaService>();
            Assert.True(nps.ConcluirTransacao(new List<ZenriVan.Models.NpsFrenteDeLoja.NpsFrenteDeLoja> { avaliacao }));
            Assert.True(nps.ConcluirTransacao(new List<ZenriVan.Models.NpsFrenteDeLoja.NpsFrenteDeLoja> { avaliacao }));
            var npsLinha = Assert.Single(Banco.Ler("select * from nps_frentedeloja_dados where id = @id", ("@id", guid)));
            Assert.Equal(8.5m, Convert.ToDecimal(npsLinha["pontuacao_nps"]));
            Assert.Equal(9, Convert.ToInt32(npsLinha["pontuacao_cliente"]));
        }
    }
}
