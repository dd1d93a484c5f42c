using System;
using System.Data.SQLite;
using System.IO;
using Linear.Tests.CyviVia;
using Linear.Tests.ZenriVanIntegracoes;
using Xunit;
using ZenbeZo.Core.ZenriVanWrapper;

namespace Linear.Tests.CyteDorMercaFacil
{
    /// <summary>
    /// The till's Mercafacil customer lookup: VelleTo.clsPlugin created by its ProgId and called
    /// late-bound, through CyteDor's clsMercaFacil and the core's wrapper, down to the platform (a
    /// local listener).
    /// </summary>
    public class MercaFacilPdvTests
    {
        [Fact]
        public void ConsultarCliente_PeloPluginDoCaixa_IniciaATransacaoNaLojaENoCaixaDoPdv()
        {
            const int filial = 918;
            // Loads the core assembly where the wrapper's ProgId is looked up.
            Assert.NotNull(typeof(MercaFacilTransacoesServiceWrapper));
            SQLiteNativo.Garantir();
            string pasta = Path.Combine(Path.GetTempPath(), "pdv918_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(pasta);
            dynamic wsPdv = Microsoft.VisualBasic.Interaction.CreateObject("VelleTo.clsWsPDV");
            try
            {
                using (var servidor = new ServidorLocal("{\"transaction_id\":\"mf-918\",\"should_display_message\":false}"))
                {
                    Banco.Integracao("MERCAFACIL", filial, "2.2", servidor.BaseUrl, "", "token-918");
                    // The till's registers (plu.db3 in its folder) hold its Mercafacil integration.
                    using (var cn = new SQLiteConnection("Data Source=" + Path.Combine(pasta, "plu.db3") + ";Version=3;"))
                    {
                        cn.Open();
                        new SQLiteCommand("create table integracao (nome_integracao text, filial int, versao text)", cn).ExecuteNonQuery();
                        new SQLiteCommand("insert into integracao values ('MERCAFACIL', 918, '2.2')", cn).ExecuteNonQuery();
                    }
                    wsPdv.DefinirAppPath(pasta, pasta, "7");
                    dynamic plugin = Microsoft.VisualBasic.Interaction.CreateObject("VelleTo.clsPlugin");
                    object retorno = null;

                    Assert.True((bool)plugin.MercaFacil_Consultar_Cliente("12345678909", ref retorno), ((dynamic)retorno)?.erro);

                    Assert.Equal("mf-918", ((dynamic)retorno).transaction_id);
                    var req = Assert.Single(servidor.Recebidas, r => r.Caminho == "/api/v2.2/transaction/start");
                    Assert.Contains("\"document_no\":\"12345678909\"", req.Corpo);
                    Assert.Equal("7", req.Cabecalhos["pdv-code"]);
                }
            }
            finally
            {
                wsPdv.DefinirAppPath("", "", "");
                Directory.Delete(pasta, true);
            }
        }

        [Fact]
        public void ConsultarDescontos_PeloPluginDoCaixa_TrazOsCodigosEValoresDaPlataforma()
        {
            const int filial = 919;
            Assert.NotNull(typeof(MercaFacilTransacoesServiceWrapper));
            SQLiteNativo.Garantir();
            string pasta = Path.Combine(Path.GetTempPath(), "pdv919_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(pasta);
            dynamic wsPdv = Microsoft.VisualBasic.Interaction.CreateObject("VelleTo.clsWsPDV");
            try
            {
                using (var servidor = new ServidorLocal(caminho => caminho.EndsWith("/apply")
                    ? "{\"loyalty\":true,\"items\":[{\"sku\":\"1001\",\"ean\":\"7891000100103\",\"quantity\":1,\"discount_value\":1.5}]}"
                    : "{\"transaction_id\":\"mf-919\",\"should_display_message\":false}"))
                {
                    Banco.Integracao("MERCAFACIL", filial, "2.2", servidor.BaseUrl, "", "token-919");
                    using (var cn = new SQLiteConnection("Data Source=" + Path.Combine(pasta, "plu.db3") + ";Version=3;"))
                    {
                        cn.Open();
                        new SQLiteCommand("create table integracao (nome_integracao text, filial int, versao text); insert into integracao values ('MERCAFACIL', 919, '2.2')", cn).ExecuteNonQuery();
                    }
                    wsPdv.DefinirAppPath(pasta, pasta, "7");
                    dynamic plugin = Microsoft.VisualBasic.Interaction.CreateObject("VelleTo.clsPlugin");
                    object retorno = null;
                    object descontos = new Microsoft.VisualBasic.Collection();

                    Assert.True((bool)plugin.MercaFacil_Consultar_Descontos("12345678909", ref retorno, ref descontos));

                    dynamic desconto = Assert.Single((Microsoft.VisualBasic.Collection)descontos);
                    Assert.Equal("1001", desconto.id);
                    Assert.Equal("7891000100103", desconto.barCode);
                    Assert.Equal(1.5m, (decimal)desconto.discount);
                }
            }
            finally
            {
                wsPdv.DefinirAppPath("", "", "");
                Directory.Delete(pasta, true);
            }
        }
    }
}
