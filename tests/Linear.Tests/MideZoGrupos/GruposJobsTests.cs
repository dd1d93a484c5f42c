using System;
using System.Linq;
using EvneNex.DB;
using LinearMonitorCommons.Model;
using MideZo.Core;
using MideZo.Core.Model;
using Xunit;
using static Linear.Tests.MideZo.MonitorTestes;

namespace Linear.Tests.MideZoGrupos
{
    /// <summary>
    /// The monitor's remaining integration groups through the dispatcher path
    /// (FabricaProcessamento.TentarInstanciar, then BaseProcessamento.Executar on the
    /// monitor_processamentos row), on seeded rows of their own.
    /// </summary>
    [Collection("MideZo monitor")]
    public class GruposJobsTests
    {
        public GruposJobsTests()
        {
            Iniciar();
        }

        [Fact]
        public void Kaizen_TransfPerdaEDiferencaExpedicao_GravamAPerdaEAjustamOPedidoComRemanescente()
        {
            Sql("replace into es1p (es1_cod, es1_desc, es1_codbarra) values (931001, 'ARROZ 5KG', '7890000931001')");
            Sql("delete from es1 where es1_cod = 931001");
            Sql("insert into es1 (es1_cod, es1_empresa, es1_um, es1_prvarejo, es1_prcusto, es1_prcompra, es2_qatu, es1_ativo) values (931001, 931, 'UN', 2.50, 1.80, 1.70, 40, 1)");
            Sql("delete from kaizen_transferencia_perda where cod_empresa = 931");
            Sql("insert into kaizen_transferencia_perda (codigo, cod_transferencia, cod_empresa, codigo_barra, qtde, data_transferencia, cod_motivo, us_cod, status) values (931001, 93101, 931, '7890000931001', 4, now(), 2, 1, 0)");
            Sql("delete from kaizen_diferenca_expedicao where expedicao_empresa = 931");
            Sql("insert into kaizen_diferenca_expedicao (codigo, expedicao_numero, expedicao_empresa, codigo_barra, cod_motivo, qtde, data_lancamento, us_cod, status) values (931001, 93102, 931, '7890000931001', 1, 3, now(), 1, 0), (931002, 93102, 931, '7890000931001', 1, 2, now(), 1, 0), (931003, 93103, 931, '7890000931001', 5, 4, now(), 1, 0)");
            // Motive 5 on shipment 93103: its open order 931931 (10 units at 2.50) loses 4, which go to a remainder order.
            Sql("delete from kaizen_expedicao where cod_empresa = 931");
            Sql("insert into kaizen_expedicao (cod_expedicao, cod_empresa, pedido_numero, excluido) values (93103, 931, 931931, 0)");
            Sql("delete from pv1 where pv1_empresa = 931"); Sql("delete from pv2 where pv1_empresa = 931"); Sql("delete from pv2_aux where pv1_empresa = 931");
            Sql("insert into pv1 (pv1_cod, pv1_empresa, pv1_status, cg1_cod, fn4_cod, pv1_data, pv1_dtentrega, pv1_horaentrega) values (931931, 931, 'Aberto', 93, 1, curdate(), curdate(), now())");
            Sql("insert into pv2 (pv1_cod, pv1_empresa, pv2_nitem, pv1_data, pv2_hora, es1_cod, es1_codbarra, pv2_vunit, pv2_quant, pv2_totitem, pv2_um, cg1_cod) values (931931, 931, 1, curdate(), curtime(), 931001, '7890000931001', 2.50, 10, 25, 'UN', 93)");
            Sql("insert into pv2_aux (pv1_cod, pv1_empresa, pv2_nitem, pv2_status) values (931931, 931, 1, 1)");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.IntegracaoKaizen.KaizenTransfPerda>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                var transf = Convert.ToInt32(Valor("select cod_transfprod from kaizen_transferencia_perda where codigo = 931001 and status = 1"));
                Assert.Equal(10m, Convert.ToDecimal(Valor($"select total from transfprod where codigo = {transf} and codempresa = 931")));
                Assert.Equal(4m, Convert.ToDecimal(Valor($"select qtde from itemtransf where codtransf = {transf} and codprod = 931001")));

                linha = Executar<global::MideZo.Modules.Processamentos.IntegracaoKaizen.KaizenDiferencaExpedicao>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                // The two rows of the same barcode make one item of 5, priced at 2.50.
                var perda = Convert.ToInt32(Valor("select max(cod_transfprod) from kaizen_diferenca_expedicao where expedicao_numero = 93102 and expedicao_empresa = 931 and status = 1 having count(*) = 2"));
                Assert.Equal(12.5m, Convert.ToDecimal(Valor($"select total from transfprod where codigo = {perda}")));
                Assert.Equal(5m, Convert.ToDecimal(Valor($"select qtde from itemtransf where codtransf = {perda} and codprod = 931001")));
                Assert.Equal(6m, Convert.ToDecimal(Valor("select pv2_quant from pv2 where pv1_cod = 931931 and pv1_empresa = 931")));
                Assert.Equal(15m, Convert.ToDecimal(Valor("select pv1_total from pv1 where pv1_cod = 931931 and pv1_empresa = 931")));
                var resto = Convert.ToInt32(Valor("select cod_pedido_residual from kaizen_diferenca_expedicao where codigo = 931003 and status = 1"));
                Assert.Equal(4m, Convert.ToDecimal(Valor($"select pv2_quant from pv2 where pv1_cod = {resto} and pv1_empresa = 931 and es1_cod = 931001")));
                Assert.Equal(10m, Convert.ToDecimal(Valor($"select pv1_valor from pv1_cond where pv1_cod = {resto} and pv1_empresa = 931")));
            }
            finally
            {
                Sql("delete from itemtransf where codempresa = 931");
                Sql("delete from transfprod where codempresa = 931");
                Sql("delete from kaizen_transferencia_perda where cod_empresa = 931");
                Sql("delete from kaizen_diferenca_expedicao where expedicao_empresa = 931");
                Sql("delete from kaizen_expedicao where cod_empresa = 931");
                Sql("delete from auditoria where historico like '%Expedição número: 93103 %'");
                Sql("delete from pv1 where pv1_empresa = 931"); Sql("delete from pv2 where pv1_empresa = 931"); Sql("delete from pv2_aux where pv1_empresa = 931"); Sql("delete from pv1_cond where pv1_empresa = 931");
                Sql("delete from es1 where es1_cod = 931001");
                Sql("delete from es1p where es1_cod = 931001");
            }
        }
            [Fact]
        public void VipCommerceApi_ExportaProdutos_EnviaODepartamentoPendenteComChaveEGravaOCodigoDevolvido()
        {
            using (var vip = new global::Linear.Tests.ZenriVanIntegracoes.ServidorLocal(caminho =>
                caminho.EndsWith("importacao/departamentos") ? "{\"success\":true,\"data\":{\"id\":5932}}" : "{}"))
            {
                Sql("delete from integracao where id_integracao = 9");
                Sql($"insert into integracao (dtimplantacao, nome_integracao, filial, id_integracao, base_url, habilitado, username, pwd, observacao) values (curdate(), 'VipCommerceApi', 932, 9, '{vip.BaseUrl}', 1, 'usr932', 'pwd932', 'dom-932')");
                Sql("replace into empresa (emp_codigo, emp_razao, emp_fantasia) values (932, 'LOJA 932', 'LOJA 932')");
                // The e-commerce jobs run only with the store's e-commerce parameter at 2.
                string chave = Valor("select pr_chave from parametro where pr_chave = 'ECOMMERCE_HABILITADO' limit 1") != null ? "ECOMMERCE_HABILITADO" : "PROD_ECOMMERCE";
                var antes = Valor($"select pr_valor from parametro where empresa = 9999 and pr_chave = '{chave}'");
                Sql($"replace into parametro (empresa, pr_chave, pr_valor) values (9999, '{chave}', '2')");
                typeof(global::MideZo.Model.Integracao).GetField("integracaoVipCommerce", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static)
                    .SetValue(null, new global::MideZo.Model.Integracao(global::MideZo.Model.Integracao.IdIntegracao.VipCommerceApi));
                Sql("replace into st_departamento_web (codigo, descricao, ativo) values (932, 'HORTIFRUTI', 1)");
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.VipCommerce.Api.ExportaProdutosApi>();

                    Assert.False(linha.PossuiErro, linha.MensagemErro);
                    var envio = vip.Recebidas.Single(r => r.Corpo.Contains("HORTIFRUTI"));
                    Assert.Equal("POST", envio.Metodo);
                    Assert.Equal("/importacao/departamentos", envio.Caminho);
                    Assert.Equal("Basic " + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("usr932:pwd932")), envio.Autorizacao);
                    Assert.Equal(5932, Convert.ToInt32(Valor("select codigo_vipcommerce from departamentos_enviados_api_vipcommerce where codigo = 932 and descricao = 'HORTIFRUTI'")));
                }
                finally
                {
                    Sql("delete from integracao where id_integracao = 9");
                    Sql(antes == null ? $"delete from parametro where empresa = 9999 and pr_chave = '{chave}'"
                                      : $"replace into parametro (empresa, pr_chave, pr_valor) values (9999, '{chave}', '{antes}')");
                    Sql("delete from st_departamento_web where codigo = 932");
                    if (BaseModel.TabelaExiste("departamentos_enviados_api_vipcommerce"))
                        Sql("delete from departamentos_enviados_api_vipcommerce where codigo = 932");
                }
            }
        }
    }
}
