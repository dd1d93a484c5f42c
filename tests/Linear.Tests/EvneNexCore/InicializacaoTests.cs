using System.Data;
using EvneNex;
using EvneNex.DB;
using Xunit;

namespace Linear.Tests.EvneNexCore
{
    // The start (CarregaConfiguracoes) runs once per process and is not made for parallel callers.
    [Collection("EvneNex banco")]
    public class InicializacaoTests
    {
        [Fact]
        public void CarregaConfiguracoes_ValidaIniPelaSegurancaEAbreMySql()
        {
            // The repo's VelriVel.ini is found walking up from the test folder; dll/Linear.Seguranca.Net.dll
            // (copied there by 006's build) validates it and hands the settings over.
            Assert.True(DBHelper.CarregaConfiguracoes());
            Assert.True(Repositorio.ConfiguracoesCarregadas);
            Assert.Equal("velrivel", Repositorio.Ini.NomeBanco);
            Assert.Equal("127.0.0.1", Repositorio.Ini.Servidor);

            using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
            {
                Assert.Equal(ConnectionState.Open, conexao.State);
                Assert.Equal("velrivel", conexao.Database);
            }
        }
    }
}
