using System;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using EvneNex.Model;
using TaltaBex;
using Xunit;

namespace Linear.Tests.TaltaBexLog
{
    /// <summary>
    /// The NFC-e authorisation as the API hands it on (Processar_NFCe with TipoXML.NFCe): the
    /// authorised XML goes into the store's month log with its trib rows.
    /// </summary>
    public class ProcessamentoNFCeTests : IDisposable
    {
        private const int Loja = 912;
        private const string Tabela = "log912cfe2512";
        private const string Chave = "35251212345678000299650010000001231000001239";
        private readonly CultureInfo _cultura = CultureInfo.CurrentCulture;

        public ProcessamentoNFCeTests()
        {
            BaseModel.ExecutaQuery("delete from empresa where emp_codigo = '" + Loja + "' or emp_cgc = '12345678000299'");
            BaseModel.ExecutaQuery("insert into empresa (emp_codigo, emp_cgc) values ('" + Loja + "', '12345678000299')");
            BaseModel.ExecutaQuery("replace into es1a (es1_codbarra, es1_cod) values ('7891000100912', 9120001)");
            BaseModel.ExecutaQuery("replace into es1 (es1_cod, es1_empresa, es1_pisconfins, es1_cstpis, pis_natreceita, es1_tributacao) values (9120001, " + Loja + ", 9111, '001', '', 911)");
            BaseModel.ExecutaQuery("replace into st_piscofins (tab_cod, tab_valor, tab_cofins) values (9111, 1.65, 7.60)");
            BaseModel.ExecutaQuery("replace into icms (codigo, codpdv) values (911, 'T18')");
            BaseModel.ExecutaQuery("drop table if exists " + Tabela + ", " + Tabela + "trib, " + Tabela + "pis, " + Tabela + "rtc");
            CultureInfo.CurrentCulture = new CultureInfo("pt-BR");
        }

        public void Dispose() => CultureInfo.CurrentCulture = _cultura;

        private const string Xml =
            "<nfeProc versao=\"4.00\" xmlns=\"http://www.portalfiscal.inf.br/nfe\"><NFe><infNFe Id=\"NFe" + Chave + "\" versao=\"4.00\">" +
            "<ide><cUF>35</cUF><natOp>VENDA</natOp><mod>65</mod><serie>1</serie><nNF>123</nNF><dhEmi>2025-12-10T10:00:00-03:00</dhEmi><tpNF>1</tpNF><tpEmis>1</tpEmis><tpAmb>2</tpAmb><verProc>4.0.1</verProc></ide>" +
            "<emit><CNPJ>12345678000299</CNPJ><xNome>LOJA TESTE</xNome></emit>" +
            "<det nItem=\"1\"><prod><cProd>7891000100912</cProd><cEAN>7891000100912</cEAN><xProd>FEIJAO</xProd><NCM>07133319</NCM><CFOP>5102</CFOP><uCom>UN</uCom>" +
            "<qCom>2.0000</qCom><vUnCom>5.00</vUnCom><vProd>10.00</vProd><cEANTrib>7891000100912</cEANTrib><uTrib>UN</uTrib><qTrib>2.0000</qTrib><vUnTrib>5.00</vUnTrib><indTot>1</indTot></prod>" +
            "<imposto><ICMS><ICMS00><orig>0</orig><CST>00</CST><modBC>3</modBC><vBC>10.00</vBC><pICMS>18.00</pICMS><vICMS>1.80</vICMS></ICMS00></ICMS></imposto></det>" +
            "<total><ICMSTot><vBC>10.00</vBC><vICMS>1.80</vICMS><vICMSDeson>0.00</vICMSDeson><vFCP>0.00</vFCP><vBCST>0.00</vBCST><vST>0.00</vST><vFCPST>0.00</vFCPST><vFCPSTRet>0.00</vFCPSTRet>" +
            "<vProd>10.00</vProd><vFrete>0.00</vFrete><vSeg>0.00</vSeg><vDesc>0.00</vDesc><vII>0.00</vII><vIPI>0.00</vIPI><vIPIDevol>0.00</vIPIDevol><vPIS>0.00</vPIS><vCOFINS>0.00</vCOFINS><vOutro>0.00</vOutro><vNF>10.00</vNF></ICMSTot></total>" +
            "<pag><detPag><indPag>0</indPag><tPag>01</tPag><vPag>10.00</vPag></detPag></pag></infNFe></NFe>" +
            "<protNFe versao=\"4.00\"><infProt><tpAmb>2</tpAmb><chNFe>" + Chave + "</chNFe><dhRecbto>2025-12-10T10:00:05-03:00</dhRecbto><nProt>135250000000001</nProt><cStat>100</cStat><xMotivo>Autorizado o uso da NF-e</xMotivo></infProt></protNFe></nfeProc>";

        [Fact]
        public void AutorizacaoNFCe_GravaANotaETributosNoLogDoMesDaLoja()
        {
            Assert.True(new ProcessamentosNFCe().Processar_NFCe(Xml, ProcessamentosNFCe.TipoXML.NFCe, 5678, Loja, 4, "2025-12-10", "00", false));

            var linha = Assert.Single(BaseModel.ExecutaQueryDT("select * from " + Tabela + " where num_cfe = 123").Rows.Cast<DataRow>());
            Assert.Equal("00", linha["cod_sit"].ToString());
            Assert.Equal("65", linha["cod_mod"].ToString());
            Assert.Equal(Chave, linha["chv_cfe"].ToString());
            Assert.Equal(10m, Convert.ToDecimal(linha["vl_cfe"]));
            Assert.Equal(1.8m, Convert.ToDecimal(linha["vl_icms"]));
            Assert.Equal("5102", Assert.Single(BaseModel.ExecutaQueryDT("select * from " + Tabela + "trib where num_cfe = 123").Rows.Cast<DataRow>())["cfop"].ToString());
        }

        [Fact]
        public void AutorizacaoNFCe_ItemComCodigoDeBarrasNaoCadastrado_GravaOTributoPeloCodigoDoProduto()
        {
            var xml = Xml.Replace("<cProd>7891000100912", "<cProd>9120001").Replace("<cEAN>7891000100912", "<cEAN>7891000999912");
            BaseModel.ExecutaQuery("delete from es1a where es1_codbarra = '7891000999912'");

            Assert.True(new ProcessamentosNFCe().Processar_NFCe(xml, ProcessamentosNFCe.TipoXML.NFCe, 5678, Loja, 4, "2025-12-10", "00", false));

            Assert.Equal("5102", Assert.Single(BaseModel.ExecutaQueryDT("select * from " + Tabela + "trib where num_cfe = 123").Rows.Cast<DataRow>())["cfop"].ToString());
        }

        [Fact]
        public void ContingenciaNFCe_GravaACapaDaNotaComADataDeEmissaoSemDeixarPendencia()
        {
            var nfe = Xml.Substring(Xml.IndexOf("<NFe>"), Xml.IndexOf("<protNFe") - Xml.IndexOf("<NFe>")).Replace("<NFe>", "<NFe xmlns=\"http://www.portalfiscal.inf.br/nfe\">");
            var pendente = clsGeralBM.RetornaDiretorioBase() + "NFCe\\PendenteProcessamento\\LJ" + Loja + "\\NFe" + Chave + "-ContOff.xml.004";
            if (File.Exists(pendente)) File.Delete(pendente);

            Assert.True(new ProcessamentosNFCe().Processar_NFCe(nfe, ProcessamentosNFCe.TipoXML.NFCeDeAlguemContingencia, 5679, Loja, 4, "2025-12-10", "09", false));

            var linha = Assert.Single(BaseModel.ExecutaQueryDT("select * from " + Tabela + " where num_cfe = 123").Rows.Cast<DataRow>());
            Assert.Equal("09", linha["cod_sit"].ToString());
            Assert.Equal(new DateTime(2025, 12, 10), Convert.ToDateTime(linha["dt_doc"]));
            Assert.False(File.Exists(pendente));
        }

        [Fact]
        public void ValidacaoRejeicao806_ReprovaProdutoComCestInvalido()
        {
            BaseModel.ExecutaQuery("create table if not exists es1_validancmWS (es1_cod int(11) not null default 0, es1_empresa int(11) not null default 0, ncm int(1) not null default 0, cest int(1) not null default 0, gtin int(1) not null default 0, ean_valido int(1) not null default 0, primary key (es1_cod, es1_empresa))");
            BaseModel.ExecutaQuery("replace into es1_validancmWS (es1_cod, es1_empresa, cest) values (9120001, " + Loja + ", 1)");
            try
            {
                Assert.False(new ProcessamentosNFCe().ValidarXML_NCM_CEST_GTIN(806, Xml, Loja));
            }
            finally
            {
                BaseModel.ExecutaQuery("delete from es1_validancmWS where es1_cod = 9120001 and es1_empresa = " + Loja);
            }
        }

        [Fact]
        public void ValidacaoRejeicao806_ItemComCodigoDeBarrasNaoCadastrado_ValidaPeloCodigoDoProduto()
        {
            BaseModel.ExecutaQuery("create table if not exists es1_validancmWS (es1_cod int(11) not null default 0, es1_empresa int(11) not null default 0, ncm int(1) not null default 0, cest int(1) not null default 0, gtin int(1) not null default 0, ean_valido int(1) not null default 0, primary key (es1_cod, es1_empresa))");
            BaseModel.ExecutaQuery("replace into es1_validancmWS (es1_cod, es1_empresa, cest) values (9120001, " + Loja + ", 1)");
            try
            {
                Assert.False(new ProcessamentosNFCe().ValidarXML_NCM_CEST_GTIN(806, Xml.Replace("<cProd>7891000100912", "<cProd>9120001").Replace("<cEAN>7891000100912", "<cEAN>7891000999912"), Loja));
            }
            finally
            {
                BaseModel.ExecutaQuery("delete from es1_validancmWS where es1_cod = 9120001 and es1_empresa = " + Loja);
            }
        }
    }
}
