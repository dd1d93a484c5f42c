using System;
using System.Data;
using System.Globalization;
using System.Linq;
using EvneNex.DB;
using EvneNex.Model;
using TaltaBex;
using TaltaBex.Model.Enum;
using Xunit;

namespace Linear.Tests.TaltaBexLog
{
    /// <summary>
    /// The CF-e SAT authorisation as the API's SATAutorizacao hands it on: the XML goes into the
    /// month's log table of the store found by the CNPJ, with its trib rows.
    /// </summary>
    public class ProcessamentoCFeTests : IDisposable
    {
        // The stores' machines run with Brazilian regional settings, which the value texts rely on.
        private readonly CultureInfo _cultura = CultureInfo.CurrentCulture;

        private const int Loja = 911;
        private const string Tabela = "log911cfe2512";
        private const string Chave = "35251212345678000199590009000012340000151234567";

        private static void Executa(string sql) => BaseModel.ExecutaQuery(sql);

        private static string Xml(string cnpj) =>
            "<CFe><infCFe Id=\"CFe" + Chave.Substring(0, 44) + "\" versao=\"0.08\">" +
            "<ide><cUF>35</cUF><mod>59</mod><nserieSAT>900001234</nserieSAT><nCFe>000015</nCFe><dEmi>20251210</dEmi><hEmi>101500</hEmi><numeroCaixa>003</numeroCaixa></ide>" +
            "<emit><CNPJ>" + cnpj + "</CNPJ><xNome>LOJA TESTE</xNome></emit>" +
            "<det nItem=\"1\"><prod><cProd>7891000100103</cProd><cEAN>7891000100103</cEAN><xProd>ARROZ</xProd><NCM>10063021</NCM><CFOP>5102</CFOP><uCom>UN</uCom>" +
            "<qCom>2.0000</qCom><vUnCom>5.00</vUnCom><vProd>10.00</vProd><indRegra>A</indRegra><vItem>10.00</vItem></prod>" +
            "<imposto><ICMS><ICMS00><Orig>0</Orig><CST>00</CST><pICMS>18.00</pICMS><vICMS>1.80</vICMS></ICMS00></ICMS></imposto></det>" +
            "<total><ICMSTot><vICMS>1.80</vICMS><vProd>10.00</vProd><vDesc>0.00</vDesc><vPIS>0.00</vPIS><vCOFINS>0.00</vCOFINS><vPISST>0.00</vPISST><vCOFINSST>0.00</vCOFINSST><vOutro>0.00</vOutro></ICMSTot><vCFe>10.00</vCFe></total>" +
            "</infCFe></CFe>";

        public ProcessamentoCFeTests()
        {
            Executa("delete from empresa where emp_codigo = '" + Loja + "' or emp_cgc = '12345678000199'");
            Executa("insert into empresa (emp_codigo, emp_cgc) values ('" + Loja + "', '12345678000199')");
            Executa("replace into es1a (es1_codbarra, es1_cod) values ('7891000100103', 9110001)");
            Executa("replace into es1 (es1_cod, es1_empresa, es1_pisconfins, es1_cstpis, pis_natreceita, es1_tributacao) values (9110001, " + Loja + ", 9111, '001', '', 911)");
            Executa("replace into st_piscofins (tab_cod, tab_valor, tab_cofins) values (9111, 1.65, 7.60)");
            Executa("replace into icms (codigo, codpdv) values (911, 'T18')");
            Executa("drop table if exists " + Tabela + ", " + Tabela + "trib, " + Tabela + "pis, " + Tabela + "rtc");
            CultureInfo.CurrentCulture = new CultureInfo("pt-BR");
        }

        public void Dispose() => CultureInfo.CurrentCulture = _cultura;

        [Fact]
        public void AutorizacaoCFe_GravaOCupomETributosNoLogDoMesDaLoja()
        {
            Assert.True(new ProcessamentosCFe().Processar_CFe(Xml("12345678000199"), TipoXMLEnum.ProcCFe, 4321, Loja, 3, "2025-12-10", "00", false));

            DataTable log = BaseModel.ExecutaQueryDT("select * from " + Tabela + " where num_cfe = 15");
            var linha = Assert.Single(log.Rows.Cast<DataRow>());
            Assert.Equal("003", linha["caixa"].ToString());
            Assert.Equal("00", linha["cod_sit"].ToString());
            Assert.Equal("004321", linha["rv"].ToString());
            Assert.Equal(Chave.Substring(0, 44), linha["chv_cfe"].ToString());
            Assert.Equal(10m, Convert.ToDecimal(linha["vl_cfe"]));
            Assert.Equal("900001234", linha["nr_sat"].ToString());
            // PIS 1.65% and COFINS 7.60% of 10.00 (CST 001) from the product's PIS/COFINS code.
            Assert.Equal(0.17m, Convert.ToDecimal(linha["vl_pis"]));
            Assert.Equal(0.76m, Convert.ToDecimal(linha["vl_cofins"]));

            DataTable trib = BaseModel.ExecutaQueryDT("select * from " + Tabela + "trib where num_cfe = 15");
            Assert.Equal("5102", Assert.Single(trib.Rows.Cast<DataRow>())["cfop"].ToString());
            Assert.Equal(1, BaseModel.ExecutaQueryDT("select * from " + Tabela + "rtc where num_nfce = 15").Rows.Count);
        }

        [Fact]
        public void AutorizacaoCFe_ItemComCodigoDeBarrasNaoCadastrado_CalculaOPisPeloCodigoDoProduto()
        {
            var xml = Xml("12345678000199").Replace("\"0.08\"", "\"0.07\"").Replace("<cProd>7891000100103", "<cProd>9110001").Replace("<cEAN>7891000100103", "<cEAN>7891000999911");
            Executa("delete from es1a where es1_codbarra = '7891000999911'");

            Assert.True(new ProcessamentosCFe().Processar_CFe(xml, TipoXMLEnum.ProcCFe, 4321, Loja, 3, "2025-12-10", "00", false));

            Assert.Equal(0.17m, Convert.ToDecimal(Assert.Single(BaseModel.ExecutaQueryDT("select * from " + Tabela + " where num_cfe = 15").Rows.Cast<DataRow>())["vl_pis"]));
        }

        [Fact]
        public void CancelamentoCFe_ZeraOCupomCancelado_ApagaSeusTributos_EGravaOCancelamento()
        {
            new ProcessamentosCFe().Processar_CFe(Xml("12345678000199"), TipoXMLEnum.ProcCFe, 4321, Loja, 3, "2025-12-10", "00", false);
            var cancelamento = "<CFeCanc><infCFe Id=\"CFe35251212345678000199590009000012340000161234560\" chCanc=\"CFe" + Chave.Substring(0, 44) + "\">" +
                "<ide><cUF>35</cUF><mod>59</mod><nserieSAT>900001234</nserieSAT><nCFe>000016</nCFe><dEmi>20251210</dEmi><hEmi>102000</hEmi><numeroCaixa>003</numeroCaixa></ide>" +
                "<emit><CNPJ>12345678000199</CNPJ></emit><total><vCFe>10.00</vCFe></total></infCFe></CFeCanc>";

            Assert.True(new ProcessamentosCFe().Processar_CFe(cancelamento, TipoXMLEnum.Cancelamento, 4322, Loja, 3, "2025-12-10", "00", false));

            var cancelado = Assert.Single(BaseModel.ExecutaQueryDT("select * from " + Tabela + " where num_cfe = 15").Rows.Cast<DataRow>());
            Assert.Equal("02", cancelado["cod_sit"].ToString());
            Assert.Equal(0m, Convert.ToDecimal(cancelado["vl_cfe"]));
            Assert.Equal(0, BaseModel.ExecutaQueryDT("select * from " + Tabela + "trib where num_cfe = 15").Rows.Count);
            Assert.Equal(0, BaseModel.ExecutaQueryDT("select * from " + Tabela + "rtc where num_nfce = 15").Rows.Count);
            Assert.Equal("02", Assert.Single(BaseModel.ExecutaQueryDT("select * from " + Tabela + " where num_cfe = 16").Rows.Cast<DataRow>())["cod_sit"].ToString());
        }

        [Fact]
        public void CancelamentoCFe_SemOCupomNoLog_GravaOCancelamento()
        {
            var cancelamento = "<CFeCanc><infCFe Id=\"CFe35251212345678000199590009000012340000161234560\" chCanc=\"CFe" + Chave.Substring(0, 44) + "\">" +
                "<ide><cUF>35</cUF><mod>59</mod><nserieSAT>900001234</nserieSAT><nCFe>000016</nCFe><dEmi>20251210</dEmi><hEmi>102000</hEmi><numeroCaixa>003</numeroCaixa></ide>" +
                "<emit><CNPJ>12345678000199</CNPJ></emit><total><vCFe>10.00</vCFe></total></infCFe></CFeCanc>";

            new ProcessamentosCFe().Processar_CFe(cancelamento, TipoXMLEnum.Cancelamento, 4322, Loja, 3, "2025-12-10", "00", false);

            Assert.Equal("02", Assert.Single(BaseModel.ExecutaQueryDT("select * from " + Tabela + " where num_cfe = 16").Rows.Cast<DataRow>())["cod_sit"].ToString());
        }

        [Fact]
        public void AutorizacaoCFe_SemDataDaVenda_GravaOCupom()
        {
            new ProcessamentosCFe().Processar_CFe(Xml("12345678000199"), TipoXMLEnum.ProcCFe, 4321, Loja, 3, _assincrono: false);

            Assert.Equal("00", Assert.Single(BaseModel.ExecutaQueryDT("select * from " + Tabela + " where num_cfe = 15").Rows.Cast<DataRow>())["cod_sit"].ToString());
        }

        [Fact]
        public void AutorizacaoCFe_DeCNPJQueNaoEDeLojaAlguma_NaoGrava()
        {
            new ProcessamentosCFe().Processar_CFe(Xml("99999999000191"), TipoXMLEnum.ProcCFe, 4321, Loja, 3, "2025-12-10", "00", false);

            Assert.False(BaseModel.TabelaExiste(Tabela) && BaseModel.ExecutaQueryDT("select * from " + Tabela + " where num_cfe = 15").Rows.Count > 0);
        }
    }
}
