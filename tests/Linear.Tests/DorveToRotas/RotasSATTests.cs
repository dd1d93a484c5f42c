using System;
using System.Globalization;
using DorveTo.Controllers;
using DorveTo.DTO;
using Linear.Tests.ZenriVanIntegracoes;
using Xunit;

namespace Linear.Tests.DorveToRotas
{
    /// <summary>
    /// api/ReceberXMLSAT: a CF-e authorised by the checkout's SAT is stored in the month's
    /// WSLinear table; a coupon that cannot be read is answered with null.
    /// </summary>
    public class RotasSATTests
    {
        private const int Loja = 929;
        // cUF 35, July 2025, CNPJ, model 59, SAT serial, coupon 21, code, check digit
        private const string Chave = "35250712345678000199599000092900002112345670";

        private static string Xml(string total) =>
            "<CFe><infCFe Id=\"CFe" + Chave + "\" versao=\"0.08\">" +
            "<ide><cUF>35</cUF><mod>59</mod><nserieSAT>900009290</nserieSAT><nCFe>000021</nCFe><dEmi>20250710</dEmi><hEmi>101500</hEmi><numeroCaixa>004</numeroCaixa></ide>" +
            "<emit><CNPJ>12345678000199</CNPJ></emit>" + total + "</infCFe></CFe>";

        [Fact]
        public void ReceberXMLSAT_GravaOCupomAutorizadoNaTabelaDoMes_ERecusaOIlegivel()
        {
            // the month's table is made by the route itself on the first coupon of that month
            if (Banco.Ler("select 1 from information_schema.tables where table_schema = database() and table_name = 'wslinear0725_arqs'").Count > 0)
                Banco.Executar("delete from wslinear0725_arqs where chaveNFe = @c", ("@c", Chave));
            // the CF-e log processing (011) is left off for this store
            Banco.Executar("replace into parametro (empresa, pr_chave, pr_valor) values (@l, 'NFCE_APLICACAO_PROCESSA_XML', '2')", ("@l", Loja));
            var cultura = CultureInfo.CurrentCulture;
            CultureInfo.CurrentCulture = new CultureInfo("pt-BR");
            try
            {
                var dto = new WsSATDto
                {
                    TipoArquivo = EvneNex.Model.TipoArquivo.NFCe, Loja = Loja, Caixa = 4, NumeroCFe = 21, NumeroRV = 777,
                    DataVenda = new DateTime(2025, 7, 10), ChaveAcesso = Chave, XMLEfetivo = Xml("<dest><CPF>12345678909</CPF></dest><total><vCFe>12.34</vCFe></total>")
                };
                var aceito = new ReceberXMLSATController().Post(dto);
                dto.XMLEfetivo = Xml("");
                dto.ChaveAcesso = Chave.Substring(0, 43) + "9";
                var recusado = new ReceberXMLSATController().Post(dto);

                Assert.NotNull(aceito);
                Assert.Null(recusado);
            }
            finally
            {
                CultureInfo.CurrentCulture = cultura;
            }
            // the authorised coupon's XML is kept in the day's folder of the store, the unreadable one as pending
            string cfe = System.IO.Path.Combine(EvneNex.Model.clsGeralBM.RetornaDiretorioBase(), "CFe");
            string diaLoja = System.IO.Path.Combine(cfe, DateTime.Now.ToString("MM-yyyy"), "Dia-" + DateTime.Now.Day.ToString("00"), "Filial-" + Loja);
            string pendentes = System.IO.Path.Combine(cfe, "PendenteProcessamento", "LJ" + Loja);
            bool salvo = System.IO.File.Exists(System.IO.Path.Combine(diaLoja, "CFe" + Chave + ".xml.004"));
            bool pendente = System.IO.File.Exists(System.IO.Path.Combine(pendentes, "CFe" + Chave.Substring(0, 43) + "9.xml.004"));
            System.IO.Directory.Delete(diaLoja, true);
            System.IO.Directory.Delete(pendentes, true);
            Assert.True(salvo);
            Assert.True(pendente);
            var linha = Assert.Single(Banco.Ler("select * from wslinear0725_arqs where chaveNFe = @c", ("@c", Chave)));
            Assert.Equal(100, Convert.ToInt32(linha["WsCstat"]));
            Assert.Equal(12.34m, Convert.ToDecimal(linha["vlrNFCe"]));
            Assert.Equal(777, Convert.ToInt64(linha["rv"]));
            Assert.Equal(4, Convert.ToInt32(linha["serie"]));   // no series sent: the checkout's number
            Assert.Equal(59, Convert.ToInt32(linha["cod_mod"]));
            Assert.Equal("10:15:00", linha["hora"].ToString());
            Assert.Equal("12345678909", linha["cpfcnpj"].ToString());   // the buyer named in dest
        }
    }
}
