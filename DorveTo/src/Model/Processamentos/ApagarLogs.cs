/*
 * Removes old web-service log files and folders, old per-company error folders and old
 * `integracao_logs` rows. ApagarLogsWS reads a retention in days, derives the log root and walks a
 * year/month/day folder tree toward the cutoff date. On that walk it deletes numeric subfolders
 * and dated .log/.zip files older than the cutoff and prunes folders left empty. It also calls
 * ApagarPastasErrosAntigos, which keeps only the current and previous month folders under each
 * company's ERROS directory. ApagarRegistrosLogsWS applies a separate retention parameter to the
 * database table.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using EvneNex;
using EvneNex.DB;
using EvneNex.Extensions;
using EvneNex.Model;

namespace DorveTo.Model.Processamentos
{
    public static class ApagarLogs
    {
        public static void ApagarLogsWS()
        {
            try
            {
                // A zero parameter falls back to 30 days; ApagarRegistrosLogsWS uses the same
                // rule.
                int diasLogs = Convert.ToInt32(DBHelper.LerParametro("WSLINEAR_DIAS_LOGS", true, 9999));
                if (diasLogs == 0) diasLogs = 30;
                string pasta = DBHelper.LerParametro("WSLINEAR_CAMINHO_ARQUIVOS", false, 9999);
                pasta = pasta.Replace('/', Path.DirectorySeparatorChar);
                // Drops one trailing backslash so that the separator appended below is not
                // doubled.
                pasta = pasta.EndsWith("\\") ? pasta.Remove(pasta.Count() - 1, 1) : pasta;
                if (pasta.Trim() == "")
                {
                    // With no configured folder the root is Logs under the base directory,
                    // otherwise WSLinear/Logs under the configured one; both end in a backslash,
                    // which the year appended in the loop relies on.
                    pasta = clsGeralBM.RetornaDiretorioBase() + "Logs\\";
                }
                else
                {
                    pasta = pasta + "\\WSLinear\\Logs\\";
                }

                // Anything dated strictly before this day is removed, so a retention of 30 keeps
                // the last 30 days.
                DateTime diaLimite = DateTime.Now.AddDays(-diasLogs);
                // Each pass goes one level deeper along the cutoff's path: pass 0 is the root
                // holding year folders, pass 1 the cutoff year, pass 2 the cutoff month and pass 3
                // the cutoff day. Folders off that path are either deleted whole at a higher level
                // or left alone.
                for (int i = 0; i <= 3; i++)
                {
                    switch (i)
                    {
                        case 1:
                            pasta = pasta + diaLimite.Year.ToString("0000");
                            break;
                        case 2:
                            pasta = pasta + "\\" + diaLimite.Month.ToString("00");
                            break;
                        case 3:
                            pasta = pasta + "\\" + diaLimite.Day.ToString("00");
                            break;
                    }

                    DirectoryInfo dir = new DirectoryInfo(pasta);

                    if (dir.Exists)
                    {
                        foreach (System.IO.DirectoryInfo subDir in dir.GetDirectories())
                        {
                            int i_val;

                            // Quotes are stripped before the numeric check, and non-numeric folder
                            // names are never deleted.
                            var nome = subDir.Name.Replace("\"", "");
                            if (Int32.TryParse(nome, out i_val))
                            {
                                // Inside the cutoff day folder no subfolder is removed; only its
                                // files are checked below.
                                if (i == 3)
                                    continue;
                                if (i == 1)
                                {

                                    // In the cutoff year, two-digit month folders below the cutoff
                                    // month are deleted with their contents; a cutoff in month 03
                                    // removes 01 and 02 and keeps 03 onward.
                                    if (diaLimite.Month.ToString("00").Equals(nome) || nome.Length != 2 || (Convert.ToInt32(nome)) >= diaLimite.Month)
                                        continue;
                                    subDir.Delete(true);
                                    continue;
                                }
                                if (i == 2)
                                {
                                    // The same rule one level down: with a cutoff on day 15, day
                                    // folders 01 to 14 of the cutoff month are removed.
                                    if (diaLimite.Day.ToString("00").Equals(nome) || nome.Length != 2 || (Convert.ToInt32(nome)) >= diaLimite.Day)
                                        continue;
                                    subDir.Delete(true);
                                    continue;
                                }

                                // At the root, only four-digit years below the cutoff year and
                                // other than the current year go; the cutoff year itself is
                                // trimmed on the deeper passes.
                                if (diaLimite.Year.ToString("0000").Equals(nome) || i_val >= diaLimite.Year) continue;
                                if (DateTime.Now.Year.ToString().Equals(nome)) continue;
                                if (nome.Length != 4) continue;
                                subDir.Delete(true);
                            }
                        }

                        foreach (System.IO.FileInfo file in dir.GetFiles())
                        {
                            // Only .log and .zip files are considered, matched case-insensitively.
                            if (!file.Name.ToLower().EndsWith(".log") && !file.Name.ToLower().EndsWith(".zip"))
                                continue;
                            // The date is taken from the last ten characters left after dropping
                            // spaces and the extension, so a name ending in a yyyy-MM-dd stamp
                            // parses. Names that do not parse under the current culture are kept.
                            var vdatalog = file.Name.Replace(" ", "").Replace(".log", "").Replace(".zip", "");
                            vdatalog = vdatalog.Length > 10 ? vdatalog.Substring(vdatalog.Length - 10) : vdatalog;
                            DateTime dLogs = DateTime.Now;
                            // Files dated on or after the cutoff day are kept.
                            if (!DateTime.TryParse(vdatalog, out dLogs) || diaLimite.Date <= dLogs.Date)
                                continue;
                            file.Delete();
                        }
                    }

                    // Also runs when the folder is absent, in which case it does nothing.
                    ApagaPastaVazias(dir);

                    // Sits inside the loop, so the error-folder cleanup runs on each of the four
                    // passes.
                    ApagarPastasErrosAntigos();

                }

            }
            catch (Exception)
            {
                throw;
            }
        }


        /// <summary>
        /// Deletes the folder only when it has no files and no subfolders, then repeats on its
        /// parent; the climb continues through every ancestor that becomes empty.
        /// </summary>
        private static void ApagaPastaVazias(DirectoryInfo diretorio)
        {
            try
            {
                if (diretorio.Exists)
                {
                    FileInfo[] fulls = diretorio.GetFiles();
                    DirectoryInfo[] fullSubD = diretorio.GetDirectories();
                    if (fulls.Length == 0 && fullSubD.Length == 0)
                    {
                        diretorio.Delete();
                        diretorio = new DirectoryInfo(diretorio.Parent.FullName);
                        ApagaPastaVazias(diretorio);
                    }

                }
            }
            catch (Exception)
            {
                throw;
            }


        }

        private static void ApagarPastasErrosAntigos()
        {
            DateTime agora = DateTime.Now;

            // Determina as pastas permitidas: mês atual e mês anterior
            var pastasPermitidas = new List<string>
            {
                agora.ToString("MM-yyyy"),
                agora.AddMonths(-1).ToString("MM-yyyy")
            };

            // Obter caminho base
            string pastaCont = Util.GetPathPastaCONT();
            string pastaPend = Util.GetPathPastaPEND();

            foreach (var lj in EvneNex.Model.Empresa.Todos())
            {


                foreach (var raiz in new[] { pastaCont, pastaPend })
                {
                    // The company code is parsed as an integer and zero-padded to three digits, so
                    // code 7 gives LJ007; a non-numeric code throws.
                    string pastaLoja = Path.Combine(raiz, "LJ" + int.Parse(lj.Emp_Codigo).ToString("000"), "ERROS");

                    if (!Directory.Exists(pastaLoja))
                        continue;

                    foreach (var subpasta in Directory.GetDirectories(pastaLoja))
                    {
                        string nomePasta = Path.GetFileName(subpasta);

                        // Any subfolder named other than the two permitted MM-yyyy values is
                        // deleted, including names in some other format.
                        if (!pastasPermitidas.Contains(nomePasta))
                        {
                            Directory.Delete(subpasta, true); // apaga a subpasta e todo seu conteúdo
                        }
                    }
                }
            }
        }


        /// <summary>
        /// Deletes `integracao_logs` rows older than this method's own retention parameter, and
        /// does nothing when the table is absent.
        /// </summary>
        public static void ApagarRegistrosLogsWS()
        {
            try
            {
                int diasLogs = Convert.ToInt32(DBHelper.LerParametro("WSLINEAR_DIAS_LOGS_INTEGRACOES", true, 9999));
                if (diasLogs == 0) diasLogs = 30;

                DateTime diaLimite = DateTime.Now.AddDays(-diasLogs);

                if (BaseModel.TabelaExiste("integracao_logs"))
                {
                    // Ensures an index on `data` before the delete filters on that column.
                    Util.CriarIndex("integracao_logs", "data", "idx_ws02");

                    // Rows strictly before the cutoff moment are removed.
                    BaseModel.ExecutaQuery("delete from integracao_logs where data < '" + Util.FormataData(diaLimite, 0) + "'");
                }


            }
            catch (Exception)
            {
                throw;
            }

        }
    }
}
