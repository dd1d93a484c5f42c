using System;
using System.Collections.Generic;
using System.IO;
using Linear.Tests.ZenriVanIntegracoes;
using Xunit;
using static Linear.Tests.MideZo.MonitorTestes;

namespace Linear.Tests.MideZo
{
    /// <summary>
    /// The monitor's models the jobs build on, called directly on rows of their own stores (916x).
    /// </summary>
    [Collection("MideZo monitor")]
    public class MonitorModelosTests
    {
        public MonitorModelosTests()
        {
            Iniciar();
        }

        [Fact]
        public void LoteItem_SoJuntaOItemAoLoteDaSuaEmpresa()
        {
            // Batch 9161001 of store 9161 is deposited in ten days; store 9162's batch of the same
            // number was deposited a month ago and must not make 9161's cheque due.
            Sql("delete from lote where lot_num = 9161001");
            Sql("insert into lote (lot_num, lot_empresa, lot_deposito, cg6_cod) values (9161001, 9161, curdate() + interval 10 day, 77), (9161001, 9162, curdate() - interval 30 day, 77)");
            Sql("delete from lote_item where lot_num = 9161001");
            Sql("insert into lote_item (lot_num, lot_empresa, fn1_num, fn1_empresa, status) values (9161001, 9161, 9161001, 9161, 0)");
            try
            {
                Assert.DoesNotContain(global::MideZo.Model.LoteItem.ItensProcessamento(), i => i.LoteNumero == 9161001);
            }
            finally
            {
                Sql("delete from lote_item where lot_num = 9161001");
                Sql("delete from lote where lot_num = 9161001");
            }
        }

        [Fact]
        public void PedidoCompraItem_PendenteSomaQuantidadeVezesEmbalagemDeCadaLinha()
        {
            // An open order of 2 boxes of 12 and 3 boxes of 6 has 42 units pending.
            Sql("delete from cm11 where cm11_empresa = 9163");
            Sql("delete from cm11a where cm11_empresa = 9163");
            Sql("insert into cm11 (cm11_num, cm11_empresa, cmd_num) values (9163001, 9163, 'Aberto')");
            Sql("insert into cm11a (cm11_num, cm11_empresa, cm11_item, es1_cod, cm11_quant, cm11_emb) values (9163001, 9163, 1, 9163001, 2, 12), (9163001, 9163, 2, 9163001, 3, 6)");
            try
            {
                var item = new global::MideZo.Model.PedidoCompraItem(new global::MideZo.Model.Produto { Codigo = 9163001, Empresa = 9163 });
                item.CarregarQuantidadeTotalPendente();
                Assert.Equal(42m, item.TotalizarQuantidadePendente());
            }
            finally
            {
                Sql("delete from cm11a where cm11_empresa = 9163");
                Sql("delete from cm11 where cm11_empresa = 9163");
            }
        }

        [Fact]
        public void CargaPDVStatus_LeControleComMenosDeDezDigitos()
        {
            string arquivo = Path.Combine(Path.GetTempPath(), "PRPRD9164.001");
            File.WriteAllLines(arquivo, new[] { "9164", "md5cupom", "md5exe" });
            try
            {
                var status = new global::MideZo.Model.CargaPDVStatus(arquivo, "PRPRD");
                Assert.Equal(9164L, status.Controle);
                Assert.Equal("001", status.Caixa);
            }
            finally
            {
                File.Delete(arquivo);
            }
        }

        [Fact]
        public void MixFiscal_RespostaDeErroNaoContaComoEnviada()
        {
            // The callers record the keys as sent only when Transmitir returns.
            using (var api = new ServidorLocal("{}", 500))
            {
                Environment.SetEnvironmentVariable("MIXFISCAL_HOST", new Uri(api.BaseUrl).Authority);
                try
                {
                    var lote = new List<global::MideZo.Model.MixFiscal.MixFiscalTransmitirXML> { new global::MideZo.Model.MixFiscal.MixFiscalTransmitirXML { xml = "<NFe/>" } };
                    Assert.ThrowsAny<Exception>(() => global::MideZo.Model.MixFiscal.MixFiscalTransmitirXML.Transmitir(lote));
                    Assert.Single(api.Recebidas);
                }
                finally
                {
                    Environment.SetEnvironmentVariable("MIXFISCAL_HOST", null);
                }
            }
        }
    }
}
