using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;
using DorveTo.Controllers;
using DorveTo.ValidacaoPDV;
using Linear.Tests.ZenriVanIntegracoes;
using Xunit;

namespace Linear.Tests.DorveToRotas
{
    /// <summary>
    /// The PDV query kinds of api/ConsultasSG not covered by RotasConsultasTests, through the
    /// controller, on rows of stores 991..993 seeded in the local MariaDB.
    /// </summary>
    public class RotasConsultasSGTests
    {
        private static object Valor(string sql, params (string, object)[] parametros) => Banco.Ler(sql, parametros).Single().Values.First();

        /// <summary>The query as the PDV sends it, under pt-BR (the stores' regional settings).</summary>
        private static Dictionary<string, object> Consulta(int loja, string tipo, object parametro, string caixa = "007")
        {
            var cultura = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = new CultureInfo("pt-BR");
            try
            {
                return new ConsultasSGController().upload(new ConsultasSGController.DadosConsulta
                { Caixa = caixa, Loja = loja.ToString(), TipoArquivo = tipo, IpCaixa = "", ParametroConsulta = parametro });
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = cultura;
            }
        }

        [Fact]
        public void ValidarDadosPdv_DevolveOsDadosDaEmpresaEOProximoRv_EImpedeFilialDesconhecida()
        {
            Banco.Executar("replace into empresa (emp_codigo, emp_cgc, emp_csc, emp_idtoken) values ('991', '99100000000191', 'CSC991', 4)");
            Banco.Executar("delete from empresa where emp_codigo = '998'");
            string tabela = new EvneNex.Entities.Vendas.wsLinear_arqs().CriarTabelaWsLinear(DateTime.Now);
            Banco.Executar("delete from " + tabela + " where loja = 991");
            Banco.Executar("insert into " + tabela + " (loja, caixa, serie, num_nfce, rv, data, chavenfe) values (991, 5, 1, 1, 700, curdate(), '991-700')");
            Banco.Executar("delete from logcnf where empresa = 991");
            Banco.Executar("insert into logcnf (empresa, caixa, cupom, data) values (991, '005', 850, now()), (991, '006', 990, now())");

            var valida = (clsDadosPDV)Consulta(991, "SG_VALIDARDADOSPDV", "{\"Caixa\":\"5\",\"empresapdv\":{\"Filial\":991}}")["dadospdv"];
            var desconhecida = (clsDadosPDV)Consulta(998, "SG_VALIDARDADOSPDV", "{\"Caixa\":\"5\",\"empresapdv\":{\"Filial\":998}}")["dadospdv"];

            Assert.False(valida.Impedimento);
            Assert.Equal(new object[] { "99100000000191", "CSC991", 4, 1 }, new object[] { valida.empresapdv.CNPJ, valida.empresapdv.CSC, valida.empresapdv.idToken, valida.empresapdv.Status_Emp });
            // the highest number of the checkout's sources (arqs 700, coupons 850) plus one
            Assert.Equal(851, valida.faixanumeracaopdv.NumeracaoRVRetornoWS);
            Assert.True(desconhecida.Impedimento);
            Assert.Equal(0, desconhecida.empresapdv.Status_Emp);
        }

        [Fact]
        public void Fidelidade_ExtratoDoCliente_EEstornoDoUltimoResgateDevolveOsPontosAsCompras()
        {
            var anterior = Banco.Ler("select empresa, pr_chave, pr_valor from parametro where empresa = 9999 and pr_chave in ('FIDELIDADE_TIPO', 'FIDELIDADE_VALIDADE_PONTOS')");
            Banco.Executar("replace into parametro (empresa, pr_chave, pr_valor) values (9999, 'FIDELIDADE_TIPO', '2'), (9999, 'FIDELIDADE_VALIDADE_PONTOS', '12')");
            Banco.Executar("delete from fidelidade where cg1_cod = 991101");
            Banco.Executar("delete from fidelidade_resgate where cg1_cod = 991101");
            Banco.Executar("delete from fidelidade_resgateitens where cg1_cod = 991101");
            var hoje = DateTime.Today;
            // points bought 12 months ago expire within the month; the last purchase is the 40 points one
            Banco.Executar("insert into fidelidade (fdl_cod, fdl_empresa, cg1_cod, fdl_data, fdl_pontos, fdl_pontoresto, fdl_ativo) values " +
                           "(1, 991, 991101, @d1, 30, 20, 0), (2, 991, 991101, @d2, 25, 0, 0), (3, 991, 991101, @d3, 40, 40, 0)",
                           ("@d1", hoje.AddMonths(-12).AddDays(10)), ("@d2", hoje.AddMonths(-1)), ("@d3", hoje.AddDays(-5)));
            Banco.Executar("insert into fidelidade_resgate (codresgate, sequencial, cg1_cod, data, pontosresgate, codempresa) values (99100001, 99100001, 991101, '2025-07-10', 35, 991)");
            Banco.Executar("insert into fidelidade_resgateitens (rsg_cod, cg1_cod, prm_cod, rsg_pontos, codresgate, codempresa) values (99100001, 991101, 999999, 35, 99100001, 991)");
            Dictionary<string, object> extrato, estorno;
            try
            {
                extrato = Consulta(991, "SG_FIDELIDADE_EXTRATO", "991101");
                estorno = Consulta(991, "SG_FIDELIDADE_ESTORNORESGATE", "991101|35");
            }
            finally
            {
                foreach (var p in anterior)
                    Banco.Executar("replace into parametro (empresa, pr_chave, pr_valor) values (@e, @c, @v)", ("@e", p["empresa"]), ("@c", p["pr_chave"]), ("@v", p["pr_valor"]));
            }

            var ptBR = new CultureInfo("pt-BR");
            Assert.Equal(60m, decimal.Parse((string)extrato["fdl_pontosatual"], ptBR));
            Assert.Equal(40m, decimal.Parse((string)extrato["fdl_ultpontuacao"], ptBR));
            Assert.Equal(hoje.AddDays(-5).ToString("dd/MM/yyyy"), extrato["fdl_ultpontuacaodata"]);
            Assert.Equal(20m, decimal.Parse((string)extrato["fdl_pontosexpirar"], ptBR));
            Assert.Equal(35m, decimal.Parse((string)extrato["fdl_ultresgate"], ptBR));
            Assert.Equal("10/07/2025", extrato["fdl_ultresgatedata"]);
            // 35 points back: the whole 25 of the emptiest purchase, then 10 of the next
            Assert.Equal("1", estorno["fdl_baixado"]);
            Assert.Equal(25m, Convert.ToDecimal(Valor("select fdl_pontoresto from fidelidade where cg1_cod = 991101 and fdl_cod = 2")));
            Assert.Equal(30m, Convert.ToDecimal(Valor("select fdl_pontoresto from fidelidade where cg1_cod = 991101 and fdl_cod = 1")));
            Assert.Empty(Banco.Ler("select codresgate from fidelidade_resgate where cg1_cod = 991101"));
            Assert.Empty(Banco.Ler("select rsg_cod from fidelidade_resgateitens where cg1_cod = 991101"));
        }

        [Fact]
        public void Devolucao_DevolveOTotalClienteEDataDaDevolucaoEmAberto_EZeroDaJaUsada()
        {
            Banco.Executar("delete from devolucao_prod where codempresa = 992");
            Banco.Executar("delete from prod_devolvido where codempresa = 992");
            Banco.Executar("insert into devolucao_prod (codigo, codempresa, status, codcliente, cgv_cod, datadevolv) values (9921, 992, 0, 992001, 5, '2025-07-10'), (9922, 992, 1, 992001, 5, '2025-07-10')");
            // 3 x 1.999 truncated to 5.99; 10 - 1 + 0.50
            Banco.Executar("insert into prod_devolvido (coddevolucao, codempresa, qtde, preco, desconto, acrescimo) values (9921, 992, 3, 1.999, 0, 0), (9921, 992, 1, 10, 1, 0.5), (9922, 992, 1, 10, 0, 0)");

            var aberta = Consulta(992, "SG_DEVOLUCAO", "9921");
            var usada = Consulta(992, "SG_DEVOLUCAO", "9922");
            var desconhecida = Consulta(992, "SG_DEVOLUCAO", "9929");

            Assert.StartsWith("1|15.49|992001|5|10/07/2025", (string)aberta["Resposta"]);
            Assert.Equal("0", usada["Resposta"]);
            Assert.Equal("", desconhecida["Resposta"]);
        }

        [Fact]
        public void Vasilhame_ListaOTicketEmAberto_BaixaOsDevolvidos_ERegistraOEmprestimo()
        {
            Banco.Executar("delete from vasilhames where vas_empresa = 993");
            Banco.Executar("delete from vasilhames_itens where vas_cod in (993001, 993002)");
            Banco.Executar("replace into cg1 (cg1_cod, cg1_nome, cg1_cpf, cg1_tipopessoa) values (993001, 'CLIENTE 993', '99300000193', 'F')");
            Banco.Executar("replace into es1p (es1_cod, es1_desc, es1_codbarra) values (993501, 'GARRAFA 993', '7899930000015'), (993502, 'ENGRADADO 993', '7899930000022')");
            // the products sold in the store whose containers are 993501 and 993502
            Banco.Executar("replace into es1 (es1_cod, es1_empresa, es1_vasilhame) values (993601, 993, 993501), (993602, 993, 993502)");
            Banco.Executar("insert into vasilhames (vas_cod, vas_empresa, cg1_cod, vas_status) values (993001, 993, 993001, 1)");
            Banco.Executar("insert into vasilhames_itens (vas_cod, es1_cod, item_qtde, item_qtdetrocado, emprestimo, emprestimo_efetivado) values (993001, 993501, 5, 1, 0, 0), (993001, 993502, 2, 0, 1, 0)");

            var aberto = Consulta(993, "SG_VASILHAME", "VV||993001");
            // fixed-width lines: product at 15, quantity at 24, checkout at 27, coupon at 31, ddMMyy at 39, HHmmss at 45
            string Linha(int produto, int quantidade) => new string(' ', 15) + produto.ToString("00000000") + " " + quantidade.ToString("000") + "007 00001234100725103000";
            var devolvido = Consulta(993, "SG_VASILHAME", "VR|" + Linha(993601, 3) + "\n" + Linha(993602, 1) + "|993001");
            var emprestado = Consulta(993, "SG_VASILHAME", "RE|2&993001&&&7&1234&100725103000\n1&993501&3&1|993002");

            Assert.Equal("1" + "07899930000015" + "00993501" + "0004" + "0" + "\r\n" +
                         "1" + "07899930000022" + "00993502" + "0002" + "1" + "\r\n" +
                         "2|993001|99300000193|CLIENTE 993", aberto["Resposta"]);
            Assert.NotNull(devolvido);
            Assert.NotNull(emprestado);
            var itens = Banco.Ler("select es1_cod, item_qtdetrocado, emprestimo_efetivado, cupom, caixa, data_cupom from vasilhames_itens where vas_cod = 993001 order by es1_cod");
            // 3 of the 4 open bottles back; the crate lent: 1 of 2 back, the other one kept (exchanged)
            Assert.Equal(new[] { "993501:4:0:1234:7", "993502:1:1:1234:7" }, itens.Select(i => string.Join(":", i["es1_cod"], i["item_qtdetrocado"], i["emprestimo_efetivado"], i["cupom"], i["caixa"])).ToArray());
            Assert.Equal(new DateTime(2025, 7, 10, 10, 30, 0), Convert.ToDateTime(itens[0]["data_cupom"]));
            Assert.Equal(1, Convert.ToInt32(Valor("select vas_status from vasilhames where vas_cod = 993001 and vas_empresa = 993")));
            var novo = Banco.Ler("select cg1_cod, caixa, cupom, dt_venda, vas_status from vasilhames where vas_cod = 993002 and vas_empresa = 993").Single();
            Assert.Equal("993001:007:001234:2025-07-10:1", string.Join(":", novo["cg1_cod"], novo["caixa"], novo["cupom"], Convert.ToDateTime(novo["dt_venda"]).ToString("yyyy-MM-dd"), novo["vas_status"]));
            var item = Banco.Ler("select es1_cod, item_qtde, emprestimo, emprestimo_efetivado, caixa from vasilhames_itens where vas_cod = 993002").Single();
            Assert.Equal("993501:3:1:1:7", string.Join(":", item["es1_cod"], item["item_qtde"], item["emprestimo"], item["emprestimo_efetivado"], item["caixa"]));
        }
        [Fact]
        public void Vasilhame_DevolucaoDeTodoOEmprestimo_EfetivaOEmprestimo()
        {
            Banco.Executar("delete from vasilhames where vas_empresa = 820");
            Banco.Executar("delete from vasilhames_itens where vas_cod = 820001");
            Banco.Executar("replace into es1 (es1_cod, es1_empresa, es1_vasilhame) values (820601, 820, 820501)");
            Banco.Executar("insert into vasilhames (vas_cod, vas_empresa, cg1_cod, vas_status) values (820001, 820, 0, 1)");
            Banco.Executar("insert into vasilhames_itens (vas_cod, es1_cod, item_qtde, item_qtdetrocado, emprestimo, emprestimo_efetivado) values (820001, 820501, 2, 0, 1, 0)");

            // both crates lent come back
            Consulta(820, "SG_VASILHAME", "VR|" + new string(' ', 15) + "00820601 002007 00001234100725103000|820001");

            Assert.Equal(1, Convert.ToInt32(Valor("select emprestimo_efetivado from vasilhames_itens where vas_cod = 820001")));
        }
            [Fact]
        public void RecriarXmlTributacao_RefazANotaPendenteDaVendaDoLogNaPastaDaLoja()
        {
            // Store 994 (SP) sold 2 x product 994001 (R$ 5,00) on register 1, sale 123, NFC-e 500 of series 1, on its own codes.
            Banco.Executar("replace into empresa (emp_codigo, emp_razao, emp_fantasia, emp_cgc, emp_inscestadual, emp_endereco, emp_numero, emp_bairro, emp_cidade, emp_cidadeibge, emp_cep, emp_uf, emp_ufibge, emp_csc, emp_idtoken, emp_regime) " +
                           "values ('994', 'LOJA TESTE 994 LTDA', 'LOJA 994', '99400000000194', '111222333444', 'RUA A', '10', 'CENTRO', 'SAO PAULO', '3550308', '01001000', 'SP', 35, 'CSC994', 1, 1)");
            Banco.Executar("replace into es1 (es1_cod, es1_empresa, es1_ncm, es1_um, es1_tributacao, es1_icmsent) values (994001, 994, '22021000', 'UN', 994, 994)");
            Banco.Executar("replace into es1p (es1_cod, es1_codbarra, es1_compl) values (994001, '7899940000011', 'AGUA MINERAL 994')");
            Banco.Executar("replace into icms (codigo, codpdv, valor) values (994, 'T94', 18)");
            Banco.Executar("replace into st_piscofins (tab_cod, tab_desc, tab_valor, tab_cofins) values (994, 'TRIBUTADO 994', 1.65, 7.6)");
            Banco.Executar("replace into finalizadoras (codigo, descricao, indpag, codMPSATNFCe, descricao_meio_pagamento) values (994, 'DINHEIRO 994', 0, '01', 'DINHEIRO')");
            Banco.Executar("create table if not exists log994venda0725 (empresa int, data date, hora varchar(8), caixa varchar(3), cupom varchar(6), item varchar(3), tipo int, codprod bigint, codbusca varchar(14), " +
                           "quant decimal(10,3), prunit decimal(10,2), desconto decimal(10,2), acrescimo decimal(10,2), total decimal(10,2), totdesc decimal(10,2), tributo varchar(4), es1_piscofins int, es1_cstpis varchar(2), operador int)");
            Banco.Executar("insert into log994venda0725 values (994, '2025-07-10', '10:15:00', '001', '000123', '001', 1, 994001, '7899940000011', 2, 5, 0, 0, 10, 0, 'T94', 994, '01', 1)");
            Banco.Executar("create table if not exists log994fin2507 (empresa int, loja int, data date, hora varchar(8), caixa varchar(3), cupom varchar(6), tipo int, codigo int, descricao varchar(60), " +
                           "valor decimal(10,2), troco decimal(10,2), valorliq decimal(10,2), desconto decimal(10,2), totdesc decimal(10,2))");
            Banco.Executar("insert into log994fin2507 values (994, 994, '2025-07-10', '10:15:00', '001', '000123', 3, 994, 'DINHEIRO 994', 10, 0, 10, 0, 0)");
            var tabela = new EvneNex.Entities.Vendas.wsLinear_arqs().CriarTabelaWsLinear(new DateTime(2025, 7, 10));
            var chave = "3525079940000000019465001000000500" + "1" + "00000123";
            chave += EvneNex.Util.Calcula_DV(chave).ToString();
            Banco.Executar("delete from " + tabela + " where loja = 994");
            Banco.Executar("insert into " + tabela + " (data, datamov, hora, NomeArq, loja, caixa, serie, num_nfce, rv, tipo_arq, status_arq, wscstat, chavenfe, vlrnfce) " +
                           "values ('2025-07-10', '2025-07-10', '10:15:00', @n, 994, 1, 1, 500, 123, 1, 3, 0, @c, 10)", ("@n", "NFCe" + chave), ("@c", chave));
            string arquivo = EvneNex.Util.GetPathPastaPEND() + "\\LJ994\\NFe" + chave + "-Pendente.xml.001";
            var nota = new EvneNex.Model.WSRow { StrChaveNFe = chave, iTipoArq = 3, nLojaNFCe = 994, nCaixa = 1, iSerieNFCe = 1, lNumNFCe = 500, lNRV = 123, strDataRec = "2025-07-10" };
            try
            {
                Consulta(994, "WS_RECRIAR_XML_TRIBUTACAO", Newtonsoft.Json.JsonConvert.SerializeObject(new[] { nota }), "001");

                Assert.True(System.IO.File.Exists(arquivo), arquivo);
                string xml = System.IO.File.ReadAllText(arquivo);
                Assert.Contains("NFe" + chave, xml);
                Assert.Contains("<cProd>7899940000011</cProd><cEAN>SEM GTIN</cEAN>", xml);
                Assert.Contains("<vNF>10.00</vNF>", xml);
            }
            finally
            {
                System.IO.File.Delete(arquivo);
                // The monitor's NAPP job reads every store's sales and payment logs: these have only the columns the job reads.
                Banco.Executar("drop table if exists log994venda0725");
                Banco.Executar("drop table if exists log994fin2507");
            }
        }
    }
}
