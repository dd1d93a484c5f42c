using System.Collections.Generic;
using System.Linq;
using DorveTo.Model.CupomVerde;
using DorveTo.Model.CupomVerde.TagLinear;
using Linear.Tests.ZenriVanIntegracoes;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Linear.Tests.DorveToRotas
{
    /// <summary>
    /// CupomVerde (the NFC-e XML sent to the customer's receipt app): its host is a 127.0.0.1
    /// listener named in the store's `integracao` row.
    /// </summary>
    public class CupomVerdeTests
    {
        private static void Integracao(int filial, string baseUrl) =>
            Banco.Executar("replace into integracao (nome_integracao, filial, id_integracao, base_url, habilitado, client_id, client_secret, token, username, pwd, versao, observacao) " +
                           "values ('CUPOMVERDE', @f, 0, @u, 1, '', '', 'chave-cv', '', '', '', '')", ("@f", filial), ("@u", baseUrl));

        [Fact]
        public void CupomVerde_EnviaOXmlComOsPagamentos_ECancelaPelaChave()
        {
            const int filial = 932;
            using (var aceita = new ServidorLocal("{\"message\":\"ok\"}"))
            using (var recusa = new ServidorLocal("{\"message\":\"chave desconhecida\"}", 422))
            {
                Integracao(filial, aceita.BaseUrl.TrimEnd('/'));
                var dados = new DadosLinear
                {
                    DadosRV = new DadosRV { NRV = 12, Caixa = 3, idCupomVerde = "12345678909" },
                    Pagamentos = new List<Pagamentos> { new Pagamentos { nome = "DINHEIRO", valor = 10.5m, Parcelas = 1 } }
                };
                string retorno = "";
                bool enviado = new CupomVerdeService().EnviarXMLNFCe(dados, "<NFe/>", filial, ref retorno);

                Integracao(filial, recusa.BaseUrl);
                string retornoCancelamento = "";
                bool cancelado = new CupomVerdeService().CancelarEnvioXML("35250712345678000199650010000000121000000121", filial, ref retornoCancelamento);

                Assert.True(enviado);
                var envio = Assert.Single(aceita.Recebidas);
                Assert.Equal("/v2/integracao/upload", envio.Caminho);
                Assert.Equal("chave-cv", envio.Cabecalhos["x-api-key"]);
                var corpo = JObject.Parse(envio.Corpo);
                Assert.Equal("12345678909", (string)corpo["cpf"]);
                Assert.Equal("DINHEIRO", (string)corpo["comprovatesPagamento"][0]["descricao"]);
                Assert.False(cancelado);
                Assert.Equal("/v2/integracao/cancelamentos/35250712345678000199650010000000121000000121", Assert.Single(recusa.Recebidas).Caminho);
                Assert.Contains("chave desconhecida", retornoCancelamento);
            }
        }
    }
}
