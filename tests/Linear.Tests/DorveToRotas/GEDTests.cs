using System;
using System.IO;
using System.IdentityModel.Tokens.Jwt;
using System.Linq;
using System.Security.Claims;
using System.Text;
using DorveTo.RenneTra;
using Linear.Tests.ZenriVanIntegracoes;
using Microsoft.IdentityModel.Tokens;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Linear.Tests.DorveToRotas
{
    /// <summary>
    /// GED (the electronic-document keeper): token, then the XML upload, to a 127.0.0.1 listener
    /// named in the store's RENNETRA `integracao` row. The token is checked against the row's
    /// password and the XML's CNPJ before anything is sent.
    /// </summary>
    public class GEDTests
    {
        private const string Senha = "senha-ged-de-teste-com-32-bytes!!";
        private const string Xml = "<NFe><infNFe><emit><CNPJ>12345678000199</CNPJ></emit></infNFe></NFe>";

        private static string Resposta(string cnpj)
        {
            var chave = new SymmetricSecurityKey(Encoding.ASCII.GetBytes(Senha));
            var jwt = new JwtSecurityTokenHandler().WriteToken(new JwtSecurityToken(
                claims: new[] { new Claim("_usr", "{\"cnpj\":\"" + cnpj + "\"}"), new Claim("scope", "DOCUMENTOS_ELETRONICOS") },
                expires: DateTime.UtcNow.AddHours(1), signingCredentials: new SigningCredentials(chave, SecurityAlgorithms.HmacSha256)));
            // one reply for both calls: the token's content and the sent document's protocol
            return "{\"content\":{\"token\":\"" + jwt + "\",\"validoAte\":\"" + DateTime.UtcNow.AddHours(1).ToString("o") + "\",\"protocolo\":\"P-1\"}}";
        }

        private static void Integracao(int filial, string baseUrl) =>
            Banco.Executar("replace into integracao (nome_integracao, filial, id_integracao, base_url, habilitado, client_id, client_secret, token, username, pwd, versao, observacao) " +
                           "values ('RENNETRA', @f, 0, @u, 1, '', '', '', 'ged-user', @p, '', '')", ("@f", filial), ("@u", baseUrl), ("@p", Senha));

        [Fact]
        public void GED_ObtemTokenEEnviaOXml_ESoGuardaComoErroQuandoOCnpjNaoConfere()
        {
            using (var ged = new ServidorLocal(Resposta("12345678000199")))
            using (var outroCnpj = new ServidorLocal(Resposta("99999999000199")))
            {
                Integracao(933, ged.BaseUrl);
                Integracao(934, outroCnpj.BaseUrl);
                object retorno = null, retornoRecusado = null;

                bool enviado = new clsGED().GED_ProcessarEnvioDados(TipoEventoGED.Contingencia, "NFe933-ContOff.xml.001", Xml, 933, ref retorno);
                bool recusado = new clsGED().GED_ProcessarEnvioDados(TipoEventoGED.Contingencia, "NFe934-ContOff.xml.001", Xml, 934, ref retornoRecusado);

                string pendentes = Path.Combine(EvneNex.Model.clsGeralBM.RetornaDiretorioBase(), "NFCe", "PendenteEnvioGED", "LJ934");
                bool guardadoComoErro = Directory.Exists(pendentes) && Directory.GetFiles(pendentes, "NFe934-ContOff.xml.001", SearchOption.AllDirectories).Any(f => f.Contains("400"));
                if (Directory.Exists(pendentes)) Directory.Delete(pendentes, true);

                Assert.True(enviado);
                Assert.Equal(new[] { "/seguranca/autenticacao/token-api", "/documentos-eletronicos/notas-fiscais" }, ged.Recebidas.Select(r => r.Caminho).ToArray());
                Assert.Equal("ged-user", ged.Recebidas[0].Cabecalhos["Linear-CodigoAcesso"]);
                var envio = ged.Recebidas[1];
                Assert.StartsWith("eyJ", envio.Cabecalhos["Authorization"]);
                var corpo = JObject.Parse(envio.Corpo);
                Assert.Equal((int)TipoEventoGED.Contingencia, (int)corpo["evento"]);
                Assert.Equal(Xml, (string)corpo["conteudoXML"]);
                Assert.Equal("P-1", ((RenneTraRetProt)retorno).content.protocolo);

                Assert.False(recusado);
                Assert.Single(outroCnpj.Recebidas);   // the token only: nothing uploaded
                Assert.True(guardadoComoErro);
            }
        }

        [Fact]
        public void Integracao_AtualizarAtributosSemUrl_MantemAUrlGravada()
        {
            Integracao(811, "http://127.0.0.1:18111/");
            try
            {
                var integracao = DorveTo.RenneTra.Integracao.LocalizarPorNome("RENNETRA", 811);
                integracao.Id = integracao.ID;
                integracao.base_url = null;
                integracao.client_id = "cliente-811";

                Assert.True(integracao.AtualizarAtributos(integracao, "id = " + integracao.ID));
                Assert.Equal("http://127.0.0.1:18111/", DorveTo.RenneTra.Integracao.LocalizarPorNome("RENNETRA", 811).base_url);
            }
            finally
            {
                Banco.Executar("delete from integracao where nome_integracao = 'RENNETRA' and filial = 811");
            }
        }

        [Fact]
        public void Integracao_GravarDuasVezes_GuardaOSegundoToken()
        {
            Banco.Executar("delete from integracao where nome_integracao = 'RENNETRA' and filial = 9722");
            try
            {
                var integracao = new DorveTo.RenneTra.Integracao { FILIAL = 9722, NOME_INTEGRACAO = "RENNETRA", TOKEN = "token-1" };
                integracao.Gravar(true);
                integracao.TOKEN = "token-2";
                integracao.Gravar(true);

                Assert.Equal("token-2", DorveTo.RenneTra.Integracao.LocalizarPorNome("RENNETRA", 9722).TOKEN);
            }
            finally
            {
                Banco.Executar("delete from integracao where nome_integracao = 'RENNETRA' and filial = 9722");
            }
        }

        [Fact]
        public void GED_Protocolos_GuardaAFalhaDeUmaNota_EConsultaAsSeguintes()
        {
            string tabela = new EvneNex.Entities.Vendas.wsLinear_arqs().CriarTabelaWsLinear(DateTime.Now);
            Banco.Executar("delete from " + tabela + " where loja = 998");
            Banco.Executar("insert into " + tabela + " (loja, caixa, serie, num_nfce, data, status_arq, chavenfe, StatusGED, idged) values " +
                           "(998, 1, 1, 1, curdate(), 1, 'GED998-1', 1, 9981), (998, 1, 1, 2, curdate(), 1, 'GED998-2', 1, 9982)");
            long id = Convert.ToInt64(Banco.Ler("select id from " + tabela + " where chavenfe = 'GED998-1'").Single()["id"]);
            Banco.Executar("delete from wslinear_erros_ged where id_ws = @i and nometabela = @t", ("@i", id), ("@t", tabela));
            using (var ged = new ServidorLocal(caminho =>
                caminho.EndsWith("/9981") ? "{\"content\":{\"status\":10,\"descricao\":\"Rejeicao 225\",\"tipoFalha\":2,\"motivoFalha\":\"falha no schema\"}}" :
                caminho.EndsWith("/9982") ? "{\"content\":{\"status\":5,\"documentoId\":59982}}" :
                "{\"content\":{\"token\":\"tk998\",\"validoAte\":\"" + DateTime.UtcNow.AddHours(1).ToString("o") + "\"}}"))
            {
                Integracao(998, ged.BaseUrl);

                DorveTo.Model.MonitorNFCe.Processar_Protocolos_GED();   // monitor job 87

                Assert.Single(Banco.Ler("select id_ws from wslinear_erros_ged where id_ws = @i and nometabela = @t and status = 10 and descricao = 'Rejeicao 225' and tipofalha = 2", ("@i", id), ("@t", tabela)));
                Assert.Equal("9", Banco.Ler("select StatusGED from " + tabela + " where chavenfe = 'GED998-1'").Single()["StatusGED"].ToString());
                Assert.Equal("59982", Banco.Ler("select idged from " + tabela + " where chavenfe = 'GED998-2' and StatusGED = 2").Single()["idged"].ToString());
            }
        }
    }
}
