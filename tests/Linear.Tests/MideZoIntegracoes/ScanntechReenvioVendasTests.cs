using System;
using LinearMonitorCommons.Model;
using Xunit;
using static Linear.Tests.MideZo.MonitorTestes;

namespace Linear.Tests.MideZoIntegracoes
{
    /// <summary>
    /// The Scanntech sales resend (the monitor screens' button, and job 21 for queued periods):
    /// the receipts of each active store's sales logs in the period go back to scanntech_venda_logs.
    /// </summary>
    [Collection("MideZo monitor")]
    public class ScanntechReenvioVendasTests
    {
        public ScanntechReenvioVendasTests()
        {
            Iniciar();
            if (!BaseModel.TabelaExiste("scanntech_venda_logs")) global::MideZo.Migration.Executar();
        }

        private static long Reenviar(DateTime de, DateTime ate, params (int loja, DateTime data)[] vendas)
        {
            try
            {
                foreach (var (loja, data) in vendas)
                {
                    string tabela = $"log{loja}venda{data:MMyy}";
                    Sql($"replace into scanntech_locais (emp_codigo, codigo_local_scanntech, ativo) values ({loja}, {loja}, 1)");
                    Sql($"create table if not exists {tabela} (cupom varchar(6), caixa varchar(3), data date, loja varchar(4))");
                    Sql($"insert into {tabela} values ('000081', '001', '{data:yyyy-MM-dd}', '0{loja}')");
                }
                Assert.True(global::MideZo.Model.Scanntech.ScanntechVenda.ReenviarVendas(de, ate));
                return Convert.ToInt64(Valor("select count(*) from scanntech_venda_logs where loja in ('814', '815') and cupom = '000081'"));
            }
            finally
            {
                foreach (var (loja, data) in vendas) Sql($"drop table if exists log{loja}venda{data:MMyy}");
                Sql("delete from scanntech_venda_logs where loja in ('814', '815')");
                Sql("delete from scanntech_locais where emp_codigo in (814, 815)");
            }
        }

        [Fact]
        public void ReenviarVendas_DuasLojas_GravaAVendaDeCadaLojaUmaVez()
        {
            var dia = new DateTime(2025, 1, 15);
            Assert.Equal(2L, Reenviar(dia.AddDays(-5), dia.AddDays(5), (814, dia), (815, dia)));
        }

        [Fact]
        public void ReenviarVendas_PeriodoQueTerminaAntesDoDiaDoInicio_LeTambemOUltimoMes()
        {
            // From 20 January to 10 February: February's log is read too.
            Assert.Equal(1L, Reenviar(new DateTime(2025, 1, 20), new DateTime(2025, 2, 10), (814, new DateTime(2025, 2, 5))));
        }
    }
}
