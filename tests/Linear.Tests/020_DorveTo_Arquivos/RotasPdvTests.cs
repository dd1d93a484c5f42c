using System;
using DorveTo.Controllers;
using Linear.Tests.ZenriVanIntegracoes;
using Xunit;
using static Linear.Tests.DorveToNFCe.WsNFCeTests;

namespace Linear.Tests.DorveToArquivos
{
    /// <summary>Routes the PDVs call besides the NFC-e ones, through their controllers, on stores 96x.</summary>
    public class RotasPdvTests
    {
        [Fact]
        public void ConsultasSG_IntegracaoBonds_PostaAAcaoDoPdv_EGravaOLogDaLojaECaixa()
        {
            const int loja = 962;
            using (var bonds = new ServidorLocal("{\"success\":\"true\",\"result\":{\"bonds_transaction_id\":\"BT-962\"}}"))
            {
                Executa("delete from integracao where filial = @f and nome_integracao = 'BONDS'", ("@f", loja));
                Executa("insert into integracao (nome_integracao, filial, base_url, username, pwd) values ('BONDS', @f, @u, 'usr962', 'pwd962')", ("@f", loja), ("@u", bonds.BaseUrl));
                Executa("delete from integracao_logs where filial = @f and nome_integracao = 'BONDSCLUB'", ("@f", loja));

                var dados = new ConsultasSGController().upload(new ConsultasSGController.DadosConsulta
                {
                    Caixa = "007", Loja = loja.ToString(), TipoArquivo = "INTEGRACAO_BONDS", IpCaixa = "registerPurchase",
                    ParametroConsulta = "action=registerPurchase&username={0}&password={1}&price=10"
                });

                Assert.Equal("BT-962", (string)dados["bonds_transaction_id"]);
                Assert.Equal("/api/ecommerce.php", bonds.Recebidas[0].Caminho);
                Assert.Equal("action=registerPurchase&username=usr962&password=pwd962&price=10", bonds.Recebidas[0].Corpo);
                Assert.Equal(1, Conta("select count(*) from integracao_logs where filial = @f and nome_integracao = 'BONDSCLUB' and id_origem = '007' and status = 1", ("@f", loja)));
            }
        }
    }
}
