using System;
using EvneNex.DB;
using Xunit;
using static Linear.Tests.MideZo.MonitorTestes;

namespace Linear.Tests.MideZo
{
    /// <summary>
    /// The start's migration integrity step on the monitor's control table (help_gman).
    /// </summary>
    [Collection("MideZo monitor")]
    public class MigracaoHelpGmanTests
    {
        public MigracaoHelpGmanTests()
        {
            Iniciar();
        }

        [Fact]
        public void VerificaIntegridade_TabelaSemCustomerId_AcrescentaAColunaEAtribuiOCnpj()
        {
            // A help_gman of an older version, without customer_id: the column is added and the
            // row takes the store's CNPJ instead of the start failing on the missing column.
            string cnpj = DBHelper.RecuperaCnpj();
            Sql("alter table help_gman drop column customer_id");
            try
            {
                global::MideZo.Migration.VerificaIntegridadeTabelas();
                Assert.Equal(cnpj, Valor("select customer_id from help_gman order by id limit 1"));
            }
            finally
            {
                Sql("alter table help_gman add column if not exists customer_id varchar(14) null");
                Sql("alter table help_gman modify column customer_id varchar(14) null after enabled");
                Sql($"update help_gman set customer_id = '{cnpj}' where customer_id is null");
            }
        }
    }
}
