using System;
using System.Collections.Generic;
using global::MideZo.Models.Comercial;
using Xunit;
using static Linear.Tests.MideZo.MonitorTestes;

namespace Linear.Tests.MideZoJobs
{
    /// <summary>
    /// The purchase order save the CCB import (job 116) goes through, on orders of its own.
    /// </summary>
    [Collection("MideZo monitor")]
    public class PedidoCompraSalvarTests
    {
        public PedidoCompraSalvarTests()
        {
            Iniciar();
        }

        [Fact]
        public void Salvar_PedidoBonificadoComZerarBonificacao_GravaOTotalZerado()
        {
            // With PC_ZERARBONIFICACAO = SIM a bonus order is stored with a zero total, not the
            // sum of its lines (3 x 4 = 12).
            var restaurar = Parametro("PC_ZERARBONIFICACAO", "SIM");
            Sql("delete from es1 where es1_cod = 812001");
            Sql("insert into es1 (es1_cod, es1_empresa, es1_ativo, es1_um) values (812001, 812, 1, 'UN')");
            Sql("delete from cm11 where cm11_empresa = 812");
            try
            {
                new global::MideZo.Controller.Pedidos.PedidoCompraController().Salvar(new MPedidoCompra
                {
                    Cm11_Empresa = 812, Cg2_Cod = 812, Cg9_Cod = 812, Fn4_Cod = 812, Cm11_Controle = 1, Cm11_Bonificacao = true, Cm11_Obs = "BONIFICACAO 812",
                    Cm11_Data = DateTime.Now, Cm11_DtEntrega = DateTime.Now, Cm11_DtFat = DateTime.Now,
                    MItensPedidoCompra = new List<MPedidoCompraItens> { new MPedidoCompraItens { Es1_Cod = 812001, Cm11_Item = 1, Cm11_Quant = 3, Cm11_PrCompra = 4 } }
                });
                Assert.Equal(0m, Convert.ToDecimal(Valor("select cm11_total from cm11 where cm11_empresa = 812")));
            }
            finally
            {
                restaurar();
                Sql("delete from cm11 where cm11_empresa = 812");
                Sql("delete from cm11a where cm11_empresa = 812");
                Sql("delete from es1 where es1_cod = 812001");
            }
        }

        [Fact]
        public void Salvar_PedidoExistenteSemItens_RecusaSemApagarOPedidoGravado()
        {
            // Saving a stored order again with no items is refused, and the stored order and its
            // items stay as they were.
            Sql("delete from cm11 where cm11_empresa = 813");
            Sql("delete from cm11a where cm11_empresa = 813");
            Sql("insert into cm11 (cm11_num, cm11_empresa) values (813, 813)");
            Sql("insert into cm11a (cm11_num, cm11_empresa, cm11_item, es1_cod) values (813, 813, 1, 813001)");
            try
            {
                Assert.ThrowsAny<Exception>(() => new global::MideZo.Controller.Pedidos.PedidoCompraController().Salvar(new MPedidoCompra
                {
                    Cm11_Num = 813, Cm11_Empresa = 813, MItensPedidoCompra = new List<MPedidoCompraItens>()
                }));
                Assert.Equal(1L, Convert.ToInt64(Valor("select count(*) from cm11 where cm11_num = 813 and cm11_empresa = 813")));
                Assert.Equal(1L, Convert.ToInt64(Valor("select count(*) from cm11a where cm11_num = 813 and cm11_empresa = 813")));
            }
            finally
            {
                Sql("delete from cm11 where cm11_empresa = 813");
                Sql("delete from cm11a where cm11_empresa = 813");
            }
        }
    }
}
