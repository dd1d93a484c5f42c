using System;
using global::MideZo.Model.Scanntech;
using LinearMonitorCommons.Model;
using Xunit;
using static Linear.Tests.MideZo.MonitorTestes;

namespace Linear.Tests.MideZoIntegracoes
{
    /// <summary>
    /// The price rows of the Scanntech prices per region (job 140), written to a work table.
    /// </summary>
    [Collection("MideZo monitor")]
    public class ScanntechPrecosRegiaoTests
    {
        public ScanntechPrecosRegiaoTests()
        {
            Iniciar();
            if (!BaseModel.TabelaExiste("scanntech_precos_regiao")) global::MideZo.Migration.Executar();
        }

        [Fact]
        public void Gravar_ComTabelaTemporaria_GravaNaTabelaDada()
        {
            string tabela = ScanntechPrecoRegiao.CriaTabelaTemporariaPrecoRegiao();
            var preco = new ScanntechPrecoRegiao(tabela) { Barcode = "7891000816001", Description = "ARROZ 816", Data_Processamento = DateTime.Now };
            try
            {
                // Id 0: a new row, inserted into the table the model was given.
                preco.Gravar(0);
                Assert.Equal(1L, Convert.ToInt64(Valor($"select count(*) from {tabela} where barcode = '7891000816001'")));
            }
            finally
            {
                Sql($"drop table if exists {tabela}");
                if (preco.NomeTabela != tabela) Sql($"drop table if exists {preco.NomeTabela}");
            }
        }
    }
}
