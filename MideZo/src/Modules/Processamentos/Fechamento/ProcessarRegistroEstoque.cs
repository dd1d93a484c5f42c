/*
 * Writes a daily snapshot of every es1 row into a per-month table. Processar takes the system date
 * and derives the month's table name. It creates the table and its indexes where needed, then
 * deletes any rows already stored for that date before inserting the new snapshot. Running twice
 * on the same day therefore replaces the data instead of duplicating it.
 */
using System;
using System.Linq;
using LinearMonitorCommons.Model;
using EvneNex.DB;
using static EvneNex.Repositorio;
using LinearMonitorCommons;
using System.Collections.Generic;

namespace MideZo.Modules.Processamentos.Fechamento
{
    /// <summary>
    /// Classe processamento de estoque
    /// </summary>
    public sealed class ProcessarRegistroEstoque : BaseFechamento
    {
        /// <summary>
        /// Recupera o número identificador do processamento
        /// </summary>
        /// <returns></returns>
        public override int Id()
        {
            return 83;
        }

        /// <summary>
        /// Recupera a descrição do processamento
        /// </summary>
        /// <returns></returns>
        public override string Descricao()
        {
            return "Processa o Registro Diário de Estoque";
        }

        /// <summary>
        /// Processamento de Registro Diario de Estoque
        /// </summary>
        /// <returns></returns>
        public override bool Processar()
        {
            DateTime dataProcessamento = LinearMonitorCommons.Helper.DataSistema();

            string dataDiarioStr = Helper.FormataData(dataProcessamento);

            // Table names use the MMyy format, e.g. month 3 of a year ending in 24 gives
            // diario0324, so each month gets its own table.
            string nomeTabela = RecuperaTabelaDiario(dataProcessamento);

            ConfigurarTabelaDiario(nomeTabela);

            // The select has no where clause, so inactive and suspended products are included. Its
            // columns map by position to the table built in CriarTabelaDiario: es1_prcustomedio
            // goes into reservado1, and constants fill reservado2 and reservado3.
            // SQL_BUFFER_RESULT is a MySQL hint that buffers the result before the insert.
            string queryInsertDiario = $"insert into {nomeTabela} select SQL_BUFFER_RESULT es1_cod, es1_empresa, '{dataDiarioStr}' as data, es2_qatu, es1_prcompra, es1_prcusto, es1_prvarejo, es1_prcustomedio as reservado1, '' as reservado2, 0 as reservado3, es1_ativo, es1_suspenso from es1 order by es1_cod, es1_empresa";

            string queryDeleteDiario = $"delete from {nomeTabela} where data = '{dataDiarioStr}'";

            // The delete must come before the insert: the primary key includes data, so inserting
            // the same day again would hit duplicate keys.
            BaseModel.ExecutaQuery(queryDeleteDiario);

            BaseModel.ExecutaQuery(queryInsertDiario);

            return true;
        }

        private static string RecuperaTabelaDiario(DateTime dataDiario)
        {
            return $"diario{dataDiario:MMyy}";
        }

        private static void ConfigurarTabelaDiario(string nomeTabela)
        {
            if (!DBHelper.TabelaExistente(nomeTabela))
                CriarTabelaDiario(nomeTabela);

            List<string> scripts = new List<string>();
            scripts.Add($"alter table {nomeTabela} add index idx_optmx_cover_1 (data,es1_cod)");
            scripts.Add($"alter table {nomeTabela} add index idx_optmx_cover_3 (es1_empresa, data, es1_cod, es1_prcompra, es2_qatu)");

            // Each index statement runs only if DBHelper.ExecucaoPermitida accepts it, so repeated
            // runs do not issue every statement unconditionally.
            foreach (string script in scripts.Where(DBHelper.ExecucaoPermitida))
                BaseModel.ExecutaQuery(script);
        }

        private static void CriarTabelaDiario(string nomeTabela)
        {
            BaseModel.ExecutaQuery($@"create table if not exists {nomeTabela} (
                    es1_cod int(6) not null default 0, 
                    es1_empresa smallint(3) not null default 1, 
                    data date, 
                    es2_qatu decimal(16,3) not null default 0, 
                    es1_prcompra decimal(16,3) not null default 0, 
                    es1_prcusto decimal(16,3) not null default 0, 
                    es1_prvarejo decimal(16,3) not null default 0, 
                    reservado1 decimal(16,3) not null default 0, 
                    reservado2 varchar(1) not null default '', 
                    reservado3 smallint(1) not null default 0,
                    es1_ativo char(1) not null default '1', 
                    es1_suspenso int(1) not null default 0, 
                    primary key(es1_cod, es1_empresa, data)
                ) engine={Ini.Engine}");
        }
    }
}
