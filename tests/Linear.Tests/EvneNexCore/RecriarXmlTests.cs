using System;
using System.IO;
using System.Xml;
using EvneNex;
using EvneNex.DB;
using EvneNex.Entities.Vendas;
using EvneNex.Model;
using Xunit;

namespace Linear.Tests.EvneNexCore
{
    [Collection("EvneNex banco")]
    public class RecriarXmlTests
    {
        private static void Sql(string sql)
        {
            using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                DBHelper.ExecutaInstrucaoSQL(sql, conexao, true);
        }

        /// <summary>
        /// Store 93 sold 2 x product 1001 (R$ 5,00) on register 1, sale 123, NFC-e 500 of series 1;
        /// the month table lists the rows of antes and then NFC-e 500. Returns NFC-e 500's key.
        /// </summary>
        private static string Semeia(params wsLinear_arqs[] antes)
        {
            Sql("replace into empresa (emp_codigo, emp_razao, emp_fantasia, emp_cgc, emp_inscestadual, emp_endereco, emp_numero, emp_bairro, emp_cidade, emp_cidadeibge, emp_cep, emp_uf, emp_ufibge, emp_csc, emp_idtoken, emp_regime) " +
                "values ('93', 'LOJA TESTE 93 LTDA', 'LOJA 93', '11222333000181', '111222333444', 'RUA A', '10', 'CENTRO', 'SAO PAULO', '3550308', '01001000', 'SP', 35, 'CSC93', 1, 1)");
            Sql("replace into es1 (es1_cod, es1_empresa, es1_ncm, es1_um, es1_tributacao, es1_icmsent) values (1001, 93, '22021000', 'UN', 1, 1)");
            Sql("replace into es1p (es1_cod, es1_codbarra, es1_compl) values (1001, '7891000100103', 'AGUA MINERAL 500ML')");
            Sql("replace into icms (codigo, codpdv, valor) values (1, 'T18', 18)");
            Sql("replace into st_piscofins (tab_cod, tab_desc, tab_valor, tab_cofins) values (1, 'TRIBUTADO', 1.65, 7.6)");
            Sql("replace into finalizadoras (codigo, descricao, indpag, codMPSATNFCe, descricao_meio_pagamento) values (1, 'DINHEIRO', 0, '01', 'DINHEIRO')");

            Sql("create table if not exists log093venda0725 (empresa int, data date, hora varchar(8), caixa varchar(3), cupom varchar(6), item varchar(3), tipo int, codprod bigint, codbusca varchar(14), " +
                "quant decimal(10,3), prunit decimal(10,2), desconto decimal(10,2), acrescimo decimal(10,2), total decimal(10,2), totdesc decimal(10,2), tributo varchar(4), es1_piscofins int, es1_cstpis varchar(2), operador int)");
            Sql("delete from log093venda0725");
            Sql("insert into log093venda0725 values (93, '2025-07-10', '10:15:00', '001', '000123', '001', 1, 1001, '7891000100103', 2, 5, 0, 0, 10, 0, 'T18', 1, '01', 1)");
            Sql("create table if not exists log093fin2507 (empresa int, loja int, data date, hora varchar(8), caixa varchar(3), cupom varchar(6), tipo int, codigo int, descricao varchar(60), " +
                "valor decimal(10,2), troco decimal(10,2), valorliq decimal(10,2), desconto decimal(10,2), totdesc decimal(10,2))");
            Sql("delete from log093fin2507");
            Sql("insert into log093fin2507 values (93, 93, '2025-07-10', '10:15:00', '001', '000123', 3, 1, 'DINHEIRO', 10, 0, 10, 0, 0)");

            var tabela = new wsLinear_arqs().CriarTabelaWsLinear(new DateTime(2025, 7, 10));
            var chave = "3525071122233300018165001000000500" + "1" + "00000123";
            chave += Util.Calcula_DV(chave).ToString();
            Sql($"delete from {tabela} where loja = 93");
            // Rebuilt without the deleted rows' gaps, the table lists its rows in the order they are recorded.
            Sql("optimize table " + tabela);
            foreach (var arq in antes)
            {
                arq.NomeTabela = tabela;
                arq.Gravar();
            }
            new wsLinear_arqs
            {
                NomeTabela = tabela, data = "2025-07-10", datamov = "2025-07-10", hora = "10:15:00", NomeArq = "NFCe" + chave,
                loja = 93, caixa = 1, serie = 1, num_nfce = 500, rv = 123, tipo_arq = 1, status_arq = 1, WsCstat = 100, ChaveNFe = chave, VlrNFCe = 10,
            }.Gravar();
            return chave;
        }

        [Fact]
        public void RecriarXMLMYSQL_MontaNFCeDaVendaDoLog()
        {
            var chave = Semeia();
            var arquivo = Path.Combine(Path.GetTempPath(), "recriar012_" + Guid.NewGuid().ToString("N"), chave + "-nfce.xml");
            object retorno = null;
            string erros = "";
            string chaveRecriada = "";
            // The stores run Windows in pt-BR (Util.RegionalWindowsOptions sets it in the registry,
            // which Mono does not read), and the XML values are written from pt-BR numbers.
            var cultura = System.Threading.Thread.CurrentThread.CurrentCulture;
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("pt-BR");
            try
            {
                Assert.True(new clsRecriar().RecriarXMLMYSQL(ref chaveRecriada, ref retorno, ref erros, "93", "1", "1", "500", "123", false,
                    "2025-07-10", "2025-07-10", "4.00", 1, arquivo, "", 0, true), erros);

                Assert.Equal(chave, chaveRecriada);
                var xml = new XmlDocument();
                xml.Load(arquivo);
                var ns = new XmlNamespaceManager(xml.NameTable);
                ns.AddNamespace("n", "http://www.portalfiscal.inf.br/nfe");
                string Valor(string caminho) => (xml.SelectSingleNode(caminho, ns) ?? xml.SelectSingleNode(caminho.Replace("n:", ""))).InnerText;
                Assert.Equal("NFe" + chave, xml.SelectSingleNode("//*[local-name()='infNFe']").Attributes["Id"].Value);
                Assert.Equal("500", Valor("//n:ide/n:nNF"));
                Assert.Equal("11222333000181", Valor("//n:emit/n:CNPJ"));
                Assert.Equal("AGUA MINERAL 500ML", Valor("//n:det/n:prod/n:xProd"));
                Assert.Equal("10.00", Valor("//n:total/n:ICMSTot/n:vNF"));
            }
            finally
            {
                System.Threading.Thread.CurrentThread.CurrentCulture = cultura;
                if (Directory.Exists(Path.GetDirectoryName(arquivo)))
                    Directory.Delete(Path.GetDirectoryName(arquivo), true);
            }
        }

        [Fact]
        public void RecriarXMLMYSQL_DiaComCopiaGuardadaValidaRecriaAsVendasSeguintes()
        {
            // NFC-e 499 of the day keeps a signed and authorized copy in the table; NFC-e 500 has none.
            var guardado = "<nfeProc versao=\"4.00\" xmlns=\"http://www.portalfiscal.inf.br/nfe\"><NFe><infNFe versao=\"4.00\" Id=\"NFe499\" /><Signature xmlns=\"http://www.w3.org/2000/09/xmldsig#\" /></NFe>" +
                "<protNFe versao=\"4.00\"><infProt><chNFe>499</chNFe><nProt>135250000000499</nProt><cStat>100</cStat></infProt></protNFe></nfeProc>";
            var chave = Semeia(new wsLinear_arqs
            {
                data = "2025-07-10", datamov = "2025-07-10", hora = "10:00:00", NomeArq = "NFCe499", loja = 93, caixa = 1, serie = 1, num_nfce = 499, rv = 122,
                tipo_arq = 1, status_arq = 1, WsCstat = 100, ChaveNFe = "499", XMLNFCE = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(guardado)),
            });
            var pasta = Path.Combine(Path.GetTempPath(), "recriar012_" + Guid.NewGuid().ToString("N"));
            object retorno = null;
            string erros = "", chaveRecriada = "";
            var cultura = System.Threading.Thread.CurrentThread.CurrentCulture;
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("pt-BR");
            try
            {
                Assert.True(new clsRecriar().RecriarXMLMYSQL(ref chaveRecriada, ref retorno, ref erros, "93", "1", "1", "", "", false,
                    "2025-07-10", "2025-07-10", "4.00", 1, Path.Combine(pasta, "dia.xml")), erros);

                Assert.Equal(chave, chaveRecriada);
            }
            finally
            {
                System.Threading.Thread.CurrentThread.CurrentCulture = cultura;
                if (Directory.Exists(pasta))
                    Directory.Delete(pasta, true);
            }
        }
    }
}
