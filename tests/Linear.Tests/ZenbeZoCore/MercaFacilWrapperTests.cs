using CyteDor.Consumer.MercaFacil;
using CyteDor.Entities.Integracao;
using CyteDor.Model.MercaFacil;
using Linear.Tests.ZenriVanIntegracoes;
using Xunit;
using ZenbeZo.Core.ZenriVanWrapper;

namespace Linear.Tests.ZenbeZoCore
{
    /// <summary>
    /// The register's Mercafacil start through the core's COM wrapper, reached by its ProgId as
    /// CyteDor's consumer does, down to the platform (a local listener).
    /// </summary>
    public class MercaFacilWrapperTests
    {
        [Fact]
        public void IniciarTransacao_PeloWrapperDoCore_ChegaAPlataformaEDevolveAResposta()
        {
            const int filial = 917;
            // Loads the core assembly where the ProgId is looked up.
            Assert.NotNull(typeof(MercaFacilTransacoesServiceWrapper));
            using (var servidor = new ServidorLocal("{\"transaction_id\":\"mf-917\",\"should_display_message\":true,\"message\":{\"text\":\"Bem-vindo\"}}"))
            {
                Banco.Integracao("MERCAFACIL", filial, "2.2", servidor.BaseUrl, "", "token-917");
                string mensagem = "";
                int tentativa = 0;

                var resposta = new MercaFacilTransacoesCoreConsumer().IniciarTransacao(
                    new DadosIntegracaoCore { Filial = filial, NomeIntegracao = "MERCAFACIL", Versao = "2.2" },
                    new ListIniciaTransacao { Filial = filial, VersaoPDV = "3.1", Caixa = 7, NumRV = 456, NumCPF = "12345678909", Telefone = "0" },
                    ref mensagem, ref tentativa);

                Assert.Equal("", mensagem);
                Assert.Equal("mf-917", resposta.Transaction_id);
                Assert.True(resposta.ShouldDisplayMessage);
                var req = Assert.Single(servidor.Recebidas, r => r.Caminho == "/api/v2.2/transaction/start");
                Assert.Contains("\"document_no\":\"12345678909\"", req.Corpo);
                Assert.Contains("\"phone\":\"\"", req.Corpo);
                Assert.Equal("7", req.Cabecalhos["pdv-code"]);
            }
        }
    }
}
