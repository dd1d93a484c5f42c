using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Web.Http;
using DorveTo.Controllers.ConcentradorNet;
using DorveTo.Controllers.Integracoes.MercaFácil;
using DorveTo.Controllers.PrinterNet;
using Linear.Tests.ZenriVanIntegracoes;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Linear.Tests.DorveToRotas
{
    /// <summary>
    /// Label and report printing queues and the Mercafacil transactions of the WSLinear API,
    /// through their controllers; the integration's host is a 127.0.0.1 listener named in its
    /// `integracao` row.
    /// </summary>
    public class RotasFilasEIntegracoesTests
    {
        private static T Controlador<T>(T controlador, HttpContent corpo = null) where T : ApiController
        {
            controlador.Request = new HttpRequestMessage { Content = corpo };
            controlador.Configuration = new HttpConfiguration();
            return controlador;
        }

        private static long Id(string sql) => Convert.ToInt64(Banco.Ler(sql).Single().Values.First());

        [Fact]
        public void FilaEtiquetas_ListaMarcaImpressaEExclui()
        {
            Banco.Executar("delete from filaetiquetas where filial = 926");
            // es1_cod -1: a label of a list of products (texto), listed without the product join
            Banco.Executar("insert into filaetiquetas (es1_cod, filial, texto, datahoralog, impressora) values (-1, 926, '5,6', now(), 1), (-1, 926, '7', now(), 1)");
            long primeira = Id("select min(id) from filaetiquetas where filial = 926");
            long segunda = Id("select max(id) from filaetiquetas where filial = 926");

            var fila = Controlador(new EtiquetaController()).GetFilaImpressao("and a.filial = 926");
            var marcada = Controlador(new EtiquetaController(), new StringContent("[" + primeira + "]", Encoding.UTF8, "application/json")).PostImpresso();
            var excluida = Controlador(new EtiquetaController()).ExcluirEtiquetas(segunda.ToString());

            Assert.Equal(HttpStatusCode.OK, fila.StatusCode);
            var itens = JArray.Parse(fila.Content.ReadAsStringAsync().Result);
            Assert.Equal(2, itens.Count);
            Assert.All(itens, i => Assert.Equal("LISTA DE PRODUTO(S)", (string)i["Es1_Desc"]));
            Assert.True(bool.Parse(marcada.Content.ReadAsStringAsync().Result));
            Assert.True(bool.Parse(excluida.Content.ReadAsStringAsync().Result));
            var restantes = Banco.Ler("select id, impresso from filaetiquetas where filial = 926");
            var restante = Assert.Single(restantes);
            Assert.Equal(primeira, Convert.ToInt64(restante["id"]));
            Assert.Equal(1, Convert.ToInt32(restante["impresso"]));
        }

        [Fact]
        public void CargaCentralizada_ListaAsCargasPendentesDaLoja_ERegistraExecucaoEFalha()
        {
            Banco.Executar("delete from carga_pdv where emp_codigo = 935");
            Banco.Executar("insert into carga_pdv (emp_codigo, status, tipo_carga, caixas_envio, arquivo_nome, arquivo, arquivo_hash, data_hora_carga, data_hora_cadastro) values " +
                           "(935, 1, 2, '1,2', 'carga-a.zip', 'ZIP', 'h1', now() - interval 1 minute, now()), " +
                           "(935, 1, 3, '1', 'carga-b.zip', 'ZIP', 'h2', now() - interval 1 minute, now()), " +
                           "(935, 1, 2, '1', 'futura.zip', 'ZIP', 'h3', now() + interval 1 day, now()), " +   // not due yet
                           "(935, 1, 2, '1', 'sem-arquivo.zip', null, 'h4', now() - interval 1 minute, now())");

            var pendentes = Controlador(new DistribuicaoCargaController()).GetCargasPendentes("935", "2,3");
            var itens = JArray.Parse(pendentes.Content.ReadAsStringAsync().Result);
            Assert.Equal(new[] { "carga-a.zip", "carga-b.zip" }, itens.Select(i => (string)i["Arquivo_Nome"]).OrderBy(n => n).ToArray());
            long a = itens.Where(i => (string)i["Arquivo_Nome"] == "carga-a.zip").Select(i => (long)i["Controle"]).Single();
            long b = itens.Where(i => (string)i["Arquivo_Nome"] == "carga-b.zip").Select(i => (long)i["Controle"]).Single();

            Controlador(new DistribuicaoCargaController()).PostRegistrarExecucao(a, 2);
            Controlador(new DistribuicaoCargaController()).PostRegistrarFalha(b, "caixa desligado");

            var executada = Banco.Ler("select status, arquivo from carga_pdv where controle = @c", ("@c", a)).Single();
            Assert.Equal(2, Convert.ToInt32(executada["status"]));
            Assert.Equal(DBNull.Value, executada["arquivo"]);
            var falha = Banco.Ler("select mensagem from carga_pdv where controle = @c", ("@c", b)).Single();
            Assert.Equal("caixa desligado", falha["mensagem"]);
        }

        [Fact]
        public void IntegracaoArquivo_CadastraListaDiretoriosDaLojaEExcluiSemItens()
        {
            var salvo = Controlador(new IntegracaoArquivoController(), new StringContent("{\"Descricao\":\"BALANCA 936\",\"Extensao\":\"txt\",\"Ativo\":true}", Encoding.UTF8, "application/json")).Save();
            long id = (long)JObject.Parse(salvo.Content.ReadAsStringAsync().Result)["Id"];
            Banco.Executar("insert into integracao_arquivos_diretorios (id_integracao_arquivos, filial, diretorio, tipodiretorio) values (@i, 936, 'cøbalancaøenvio', 1)", ("@i", id));

            var diretorios = JArray.Parse(Controlador(new IntegracaoArquivoController()).GetListDiretorios(936).Content.ReadAsStringAsync().Result);
            var podeExcluir = Controlador(new IntegracaoArquivoController()).ValidaExclusao((int)id);
            var excluido = Controlador(new IntegracaoArquivoController()).Delete(id);
            Banco.Executar("delete from integracao_arquivos_diretorios where id_integracao_arquivos = @i", ("@i", id));

            Assert.True(id > 0);
            Assert.Equal(@"c\balanca\envio", (string)Assert.Single(diretorios)["Diretorio"]);
            Assert.True(bool.Parse(podeExcluir.Content.ReadAsStringAsync().Result));
            Assert.True(bool.Parse(excluido.Content.ReadAsStringAsync().Result));
            Assert.Empty(Banco.Ler("select id from integracao_arquivos where id = @i", ("@i", id)));
        }

        [Fact]
        public void IntegracaoArquivo_ListaAsIntegracoesEOsItensComAtivoEStatus()
        {
            Banco.Executar("delete from integracao_arquivos where descricao = 'BALANCA 980'");
            Banco.Executar("insert into integracao_arquivos (descricao, extensao, ativo) values ('BALANCA 980', 'txt', 1)");
            long id = Id("select id from integracao_arquivos where descricao = 'BALANCA 980'");
            Banco.Executar("delete from integracao_arquivos_itens where filial = 980");
            Banco.Executar("insert into integracao_arquivos_itens (filial, id_integracao_arquivos, nomearquivo, tipodiretorio, hasharquivo, status) values (980, @i, 'a.txt', 1, 'h980a', 0), (980, @i, 'b.txt', 1, 'h980b', 1)", ("@i", id));

            var lista = JArray.Parse(Controlador(new IntegracaoArquivoController()).GetList("descricao = 'BALANCA 980'").Content.ReadAsStringAsync().Result);
            var itens = JArray.Parse(Controlador(new IntegracaoArquivoController()).GetArquivosItens("filial = 980").Content.ReadAsStringAsync().Result);

            Assert.True((bool)Assert.Single(lista)["Ativo"]);
            Assert.Equal(new[] { false, true }, itens.OrderBy(i => (string)i["NomeArquivo"]).Select(i => (bool)i["Status"]).ToArray());
        }

        [Fact]
        public void FilaRelatorios_ListaEAtualizaOStatusDaImpressao()
        {
            Banco.Executar("delete from filarelatorios where impressora = 'IMP-927'");
            Banco.Executar("insert into filarelatorios (datahoralog, impressora, nomearquivo, arquivo) values (now(), 'IMP-927', 'rel927.pdf', 'PDF')");
            long id = Id("select id from filarelatorios where impressora = 'IMP-927'");

            var fila = Controlador(new ImpressaoRelatorioController()).GetFilaImpresao("a.impressora = 'IMP-927'");
            var atualizada = Controlador(new ImpressaoRelatorioController()).PutStatusImpressao(id.ToString(), "2");

            var itens = JArray.Parse(fila.Content.ReadAsStringAsync().Result);
            Assert.Equal("rel927.pdf", (string)Assert.Single(itens)["NomeArquivo"]);
            Assert.True(bool.Parse(atualizada.Content.ReadAsStringAsync().Result));
            Assert.Equal(2, Convert.ToInt32(Banco.Ler("select statusimpressao from filarelatorios where id = @id", ("@id", id)).Single()["statusimpressao"]));
        }

        [Fact]
        public void Mercafacil_IniciarTransacao_RespondeOsDadosDaTransacao()
        {
            const int filial = 928;
            using (var servidor = new ServidorLocal("{\"transaction_id\":\"mf-928\",\"should_display_message\":true}"))
            {
                Banco.Integracao("MERCAFACIL", filial, "2.2", servidor.BaseUrl, "", "token-928");

                var resposta = Controlador(new MercaFacilTransacoesController(null, null))
                    .Start(new ZenriVan.Models.Mercafacil.Cliente { Cpf = "12345678909", Telefone = "11999990000" }, filial, "3.1", "007", "000928").Result;

                Assert.Equal(HttpStatusCode.OK, resposta.StatusCode);
                var corpo = JObject.Parse(resposta.Content.ReadAsStringAsync().Result);
                Assert.Equal("mf-928", (string)corpo["transaction_id"]);
                Assert.True((bool)corpo["should_display_message"]);
                Assert.Equal("/api/v2.2/transaction/start", Assert.Single(servidor.Recebidas).Caminho);
            }
        }

        [Fact]
        public void Mercafacil_Mensagem_RespondeOsDadosDoParceiro_EARecusaComOStatusEARespostaDele()
        {
            using (var aceita = new ServidorLocal("{\"transaction_id\":\"mf-996\",\"message\":{\"text\":\"Leia o QR Code\"}}"))
            using (var recusa = new ServidorLocal("{\"message\":\"transacao desconhecida\"}", 422))
            {
                Banco.Integracao("MERCAFACIL", 996, "2.2", aceita.BaseUrl, "", "token-996");
                Banco.Integracao("MERCAFACIL", 997, "2.2", recusa.BaseUrl, "", "token-997");
                int porta = Linear.Tests.DorveToNFCe.WsNFCeTests.PortaLivre();
                using (Microsoft.Owin.Hosting.WebApp.Start<DorveTo.Startup>(new Microsoft.Owin.Hosting.StartOptions { Urls = { $"http://127.0.0.1:{porta}/" } }))
                using (var http = new HttpClient())
                {
                    Func<StringContent> pedido = () => new StringContent("{\"transaction_id\":\"mf-996\",\"tag\":\"qrcode\"}", Encoding.UTF8, "application/json");
                    var resposta = http.PostAsync($"http://127.0.0.1:{porta}/api/Mercafacil/MercaFacilTransacoes/mensagem/996/007/3.1", pedido()).Result;
                    var recusada = http.PostAsync($"http://127.0.0.1:{porta}/api/Mercafacil/MercaFacilTransacoes/mensagem/997/3.1", pedido()).Result;

                    string texto = resposta.Content.ReadAsStringAsync().Result;
                    Assert.True(resposta.StatusCode == HttpStatusCode.OK, texto);
                    var corpo = JObject.Parse(texto);
                    Assert.Equal("mf-996", (string)corpo["transaction_id"]);
                    Assert.Equal("Leia o QR Code", (string)corpo["message"]["text"]);
                    Assert.Equal(HttpStatusCode.InternalServerError, recusada.StatusCode);
                    Assert.Contains("transacao desconhecida", recusada.Content.ReadAsStringAsync().Result);
                    Assert.Equal("/api/v2.2/transaction/message", Assert.Single(recusa.Recebidas).Caminho);
                }
            }
        }
    }
}
