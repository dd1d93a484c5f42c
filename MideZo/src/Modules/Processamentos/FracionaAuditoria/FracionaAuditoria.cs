/*
 * Splits the auditoria table by period once a day. The first run moves every row dated 2024 or
 * earlier, plus rows with no DATA, into auditoria2024. Every run then moves each finished month
 * from 2025 on into its own auditoriaYYMM table and leaves the current month in place. Processar
 * picks the path by checking information_schema for auditoria2024 in the current database, and
 * both paths end in CriarAuditoriaAnoMes.
 */
using MideZo.Core.Modules.Processamentos;
using MideZo.Model;
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.Data;

namespace MideZo.Modules.Processamentos.FracionaAuditoria
{
    public sealed class FracionaAuditoria : BaseProcessamento
    {
        public override int Id()
        {
            return 132;
        }

        public override string Descricao()
        {
            return "Fracionar Auditoria";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Manutencao;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();

            Habilitado = true;
            Continuo = false;
            Periodicidade = Core.Model.Periodicidade.Diaria;
            Configuravel = false;
            Intervalo = 0; //roda apenas 1 vez por dia
            IntervaloErro = 0; //roda apenas 1 vez por dia
            PrevisaoExecucao = Helper.SetTime(DateTime.Now.AddDays(1), 0, 10, 0); //proxima execuacao sera sempre +1 dia as 00:10
        }

        public override void Executar(Core.Model.Processamento processamento)
        {
            try
            {
                if (Processar())
                    processamento.Atualiza();
            }
            catch (Exception ex)
            {
                processamento?.RegistraFalha(ex);
            }
        }

        public override bool Processar()
        {
            using (IDbConnection connection = DBHelper.ConexaoBD())
            {
                try
                {
                    // COUNT(*) yields exactly one row, so the loop body runs once; existe is 0
                    // when the archive table is missing.
                    using (IDataReader reader = EvneNex.DB.DBHelper.RecuperaReader("SELECT COUNT(*) AS existe FROM information_schema.`TABLES` WHERE TABLE_NAME = 'auditoria2024' AND table_schema = DATABASE()", connection))
                    {
                        int existe;

                        while (reader.Read())
                        {
                            object result = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "existe");

                            if (result != DBNull.Value)
                                existe = Convert.ToInt32(result);
                            else
                                existe = 0;

                            if (existe == 0)
                            {
                                // First run: the old rows are archived before the monthly split,
                                // so the split query no longer sees years up to 2024.
                                CriarAuditoria2024();
                            }
                            else
                            {
                                CriarAuditoriaAnoMes();
                            }
                        }
                    }
                    return true;
                }
                catch
                {
                    throw;
                }
            }
        }

        private static void CriarAuditoria2024()
        {
            // Copies first and deletes second with the same WHERE, so the rows removed are the
            // ones just copied; rows with a NULL DATA land here too and are never picked up by the
            // monthly split.
            BaseModel.ExecutaQuery("CREATE TABLE auditoria2024 AS SELECT * FROM auditoria WHERE DATE_FORMAT( DATA ,'%Y') <= 2024 OR (DATA IS NULL)");
            BaseModel.ExecutaQuery("DELETE FROM auditoria WHERE DATE_FORMAT( DATA ,'%Y') <= 2024 OR (DATA IS NULL)");

            CriarAuditoriaAnoMes();
        }

        private static void CriarAuditoriaAnoMes()
        {
            DateTime hoje = DateTime.Now;
            // yyMM of today, e.g. March 2026 gives 2603, the same shape meses is built in below.
            string atual = hoje.ToString("yyMM");
            string meses;
            string sql = "SELECT DISTINCT DATE_FORMAT( DATA ,'%y') ano, DATE_FORMAT( DATA ,'%m') mes FROM auditoria WHERE ( DATA IS NOT NULL )";
            // Keeps only rows from 2025 on and before the current month, e.g. run on 2026/03/15
            // the string comparison keeps '2026/02' and drops '2026/03'; ordering moves months
            // oldest first.
            sql = sql + " AND DATE_FORMAT(DATA,'%Y/%m') < '" + hoje.ToString("yyyy/MM") + "' AND DATE_FORMAT( DATA ,'%Y') >= 2025 ORDER BY ano, mes";

            using (IDbConnection connection = DBHelper.ConexaoBD())
            {
                using (IDataReader read = EvneNex.DB.DBHelper.RecuperaReader(sql, connection))
                {
                    while (read.Read())
                    {
                        // Two-digit year plus month, e.g. ano 25 and mes 01 give 2501 and the
                        // table auditoria2501.
                        meses = read["ano"].ToString() + read["mes"].ToString();

                        if (meses != atual)
                        {
                            sql = "CREATE TABLE IF NOT EXISTS auditoria" + meses + " AS SELECT * FROM auditoria WHERE DATE_FORMAT( DATA ,'%y%m') = " + read["ano"].ToString() + read["mes"].ToString() + " AND ( DATA IS NOT NULL )";
                            BaseModel.ExecutaQuery(sql);

                            // Rows whose codigo is already in the monthly table are skipped, so a
                            // later run for a month whose table exists copies only rows not yet
                            // archived there.
                            sql = "INSERT INTO auditoria" + meses + " SELECT * FROM auditoria WHERE DATE_FORMAT(DATA, '%y%m') = " + meses + " AND (DATA IS NOT NULL) AND codigo NOT IN( SELECT codigo FROM auditoria" + meses + " )";
                            BaseModel.ExecutaQuery(sql);

                            // The delete comes after both copy statements, so a month's rows leave
                            // auditoria only after being copied to its monthly table.
                            sql = "DELETE FROM auditoria WHERE DATE_FORMAT( DATA ,'%y%m') = " + read["ano"].ToString() + read["mes"].ToString() + " AND ( DATA IS NOT NULL )";

                            BaseModel.ExecutaQuery(sql);
                        }
                    }
                }
            }
        }
    }
}
