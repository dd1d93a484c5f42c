using System;
using System.IO;
using global::MideZo.Modules.Processamentos.NielsenIQ;
using Xunit;
using static Linear.Tests.MideZo.MonitorTestes;

namespace Linear.Tests.MideZoJobs
{
    /// <summary>
    /// The NielsenIQ export (job 122) through the dispatcher path, on the rows of its own store
    /// (9122), uploading to the SFTP server of tests/sftp-nielseniq.sh (127.0.0.1:46422, user
    /// nielseniq chrooted in /srv/nielseniq).
    /// </summary>
    [Collection("MideZo monitor")]
    public class NielsenIQTests
    {
        private const string Chroot = "/srv/nielseniq";

        public NielsenIQTests()
        {
            Iniciar();
        }

        [Fact]
        public void NielsenIQ_ReenvioDoPeriodo_EnviaAsVendasDosDiasPorSftpEGravaOStatus()
        {
            // The re-send of a requested range runs on any weekday: each day's sales items of the
            // store (PDV logs of sales and payments) are appended to one file named by the week of
            // the range's last day and the encrypted CNPJ, uploaded to /DELIVERY/NOVO SETS/, and
            // the range is cleared with a tipo 2 status on its last day.
            string venda = "log9122venda0324", fin = "log9122fin2403";
            string loja = NielsenIQExporter.Encrypt("91220000000191");
            string remoto = Path.Combine(Chroot, "DELIVERY", "NOVO SETS", "ORBITA202410_V2_BACKDATA_" + loja + ".TXT");
            Sql("replace into empresa (emp_codigo, emp_razao, emp_fantasia, emp_cgc) values ('9122', 'LOJA 9122', 'LOJA 9122', '91220000000191')");
            Sql("replace into st_familia (tab_cod, tab_desc) values (9122, 'MERCEARIA 9122')");
            Sql("replace into es1p (es1_cod, es1_desc, es1_familia) values (9122001, 'CAFE; 9122', 9122)");
            foreach (var t in new[] { venda, fin }) Sql($"drop table if exists {t}");
            Sql($"create table {venda} (data date, hora time, caixa varchar(3), cupom varchar(6), item varchar(3), tipo char(1), consumidor char(14) not null default '', codprod bigint, codbusca varchar(14), quant decimal(12,3), prunit decimal(12,2), total decimal(12,2), desconto decimal(12,2))");
            Sql($"insert into {venda} values ('2024-03-05', '10:15:00', '2', '122', '1', '1', '', 9122001, '7891000912201', 2, 9.90, 19.80, 0), " +
                "('2024-03-06', '11:00:00', '3', '123', '1', '1', '12345678909', 9122001, '7891000912201', 1, 9.90, 9.90, 0.50), " +
                "('2024-03-06', '11:05:00', '3', '124', '1', '2', '', 9122001, '7891000912201', 1, 9.90, 9.90, 0)");
            Sql($"create table {fin} (data date, caixa varchar(3), cupom varchar(6), tipo int, descricao varchar(20), valor decimal(12,2))");
            Sql($"insert into {fin} values ('2024-03-05', '2', '122', 3, 'DINHEIRO', 19.80), ('2024-03-06', '3', '123', 3, 'CARTAO', 9.40), ('2024-03-06', '3', '124', 3, 'DINHEIRO', 9.90)");
            Sql("replace into nielseniq_conf (empresa, habilitado, repositorio, user, pass, reenvioinicio, reenviofinal) values " +
                $"(9122, 0, '{NielsenIQExporter.Encrypt("127.0.0.1")}', '{NielsenIQExporter.Encrypt("nielseniq")}', '{NielsenIQExporter.Encrypt("nielseniq-sftp")}', '2024-03-04', '2024-03-06')");
            Sql("delete from nielseniq_transac where empresa = 9122");
            File.Delete(remoto);
            try
            {
                Executar<NielsenIQExporter>();

                Assert.True(File.Exists(remoto), "arquivo não chegou ao servidor SFTP");
                Assert.Equal(new[]
                {
                    $"2024-03-05 10:15:00;{loja};2;122;19.80;;DINHEIRO;7891000912201;9122001;CAFE 9122;2.000;9.90;19.80;0.00;MERCEARIA 9122;",
                    $"2024-03-06 11:00:00;{loja};3;123;9.40;12345678909;CARTAO;7891000912201;9122001;CAFE 9122;1.000;9.90;9.90;0.50;MERCEARIA 9122;",
                }, File.ReadAllLines(remoto));
                Assert.Equal("BACKDATA OK", Valor("select obs from nielseniq_transac where empresa = 9122 and data = '2024-03-06' and tipo = 2"));
                Assert.Equal(0L, Convert.ToInt64(Valor("select count(*) from nielseniq_conf where empresa = 9122 and (reenvioinicio is not null or reenviofinal is not null)")));
            }
            finally
            {
                File.Delete(remoto);
                foreach (var t in new[] { venda, fin }) Sql($"drop table if exists {t}");
                Sql("delete from nielseniq_transac where empresa = 9122");
                Sql("delete from nielseniq_conf where empresa = 9122");
                Sql("delete from es1p where es1_cod = 9122001");
                Sql("delete from st_familia where tab_cod = 9122");
                Sql("delete from empresa where emp_codigo = '9122'");
            }
        }
    }
}
