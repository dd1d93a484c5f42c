using System;
using System.Linq;
using EvneNex.DB;
using LinearMonitorCommons.Model;
using MideZo.Core;
using MideZo.Core.Model;
using Xunit;

namespace Linear.Tests.MideZo
{
    /// <summary>
    /// What the monitor's job tests share: the start (settings, the jobs' assembly loaded, then
    /// discovery), a run of a job's monitor_processamentos row as the dispatcher does it
    /// (FabricaProcessamento.TentarInstanciar, then BaseProcessamento.Executar), and SQL on the
    /// local MariaDB.
    /// </summary>
    internal static class MonitorTestes
    {
        public static void Iniciar()
        {
            Assert.True(DBHelper.CarregaConfiguracoes());
            Assert.NotNull(typeof(global::MideZo.Modules.Processamentos.LimparPedidosParciais).Assembly);
            // Another test process discovering on the same new database may add a row between the
            // look-up and the insert: a second pass finds it.
            for (int passo = 1; ; passo++)
            {
                try
                {
                    new FabricaGrupos().Construir();
                    new FabricaProcessamento().Construir();
                    return;
                }
                catch (MySql.Data.MySqlClient.MySqlException) when (passo < 3) { }
            }
        }

        public static void Sql(string sql) => BaseModel.ExecutaQuery(sql);

        public static Processamento Linha(int id) => Processamento.RecuperarProcessamentos(id).Single();

        /// <summary>Runs the row as the dispatcher's ExecutarPrimario does and reads it back.</summary>
        public static Processamento Executar(int id)
        {
            var processamento = Linha(id);
            var job = FabricaProcessamento.TentarInstanciar(processamento.ReferenciaClasse);
            processamento.SetarEmExecucao();
            job.Executar(processamento);
            return Linha(id);
        }

        public static Processamento Executar<T>() where T : global::MideZo.Core.Modules.Processamentos.BaseProcessamento, new()
        {
            int id = new T().Id();
            Assert.IsType<T>(FabricaProcessamento.TentarInstanciar(Linha(id).ReferenciaClasse));
            return Executar(id);
        }

        public static object Valor(string sql)
        {
            using (var conexao = DBHelper.ConexaoBD())
            using (var reader = DBHelper.RecuperaReader(sql, conexao))
                return reader.Read() ? reader.GetValue(0) : null;
        }

        /// <summary>Sets an ERP parameter for the test and gives back a step that puts the old value back.</summary>
        public static Action Parametro(string chave, string valor)
        {
            var antigo = Valor($"select pr_valor from parametro where empresa = 9999 and pr_chave = '{chave}'");
            Sql($"replace into parametro (empresa, pr_chave, pr_valor) values (9999, '{chave}', '{valor}')");
            return () => Sql(antigo == null
                ? $"delete from parametro where empresa = 9999 and pr_chave = '{chave}'"
                : $"replace into parametro (empresa, pr_chave, pr_valor) values (9999, '{chave}', '{antigo}')");
        }

        /// <summary>The stores with stock movement are kept a day in the process cache (Empresa): read them again.</summary>
        public static void EsquecerEmpresasComMovimento()
        {
            var cache = Type.GetType("System.Runtime.Caching.MemoryCache, System.Runtime.Caching, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a");
            dynamic padrao = cache.GetProperty("Default").GetValue(null);
            padrao.Remove("TodasComMovimentoEstoque", null);
        }

        /// <summary>Turns the API's configuration (WSLinear) on and gives back a step that puts it back.</summary>
        public static Action WSLinearHabilitado()
        {
            bool semConfiguracao = Valor("select id from cydero_configuracoes limit 1") == null;
            var habilitado = semConfiguracao ? null : Valor("select habilitado from cydero_configuracoes limit 1");
            if (semConfiguracao) Sql("insert into cydero_configuracoes (base_url, habilitado) values ('http://127.0.0.1:1/', 1)");
            else Sql("update cydero_configuracoes set habilitado = 1");
            return () => Sql(semConfiguracao ? "delete from cydero_configuracoes" : $"update cydero_configuracoes set habilitado = {Convert.ToInt32(habilitado)}");
        }
    }
}
