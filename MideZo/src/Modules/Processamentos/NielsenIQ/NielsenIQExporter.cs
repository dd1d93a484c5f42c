/*
 * Scheduled export that, for each company row of nielseniq_conf, builds a semicolon-separated text
 * file of sales lines from the monthly sales and payment log tables and uploads it over SFTP.
 * Executar ensures the tables exist, runs ProcessarBackData for any requested resend range, checks
 * that some company is configured, then calls Processar, which works only on Tuesdays and sends
 * the next pending Monday to Sunday week. Both paths share the static connection fields, the name
 * tag idNomeArq and the bGerouArquivo flag: set credentials, probe the server, name and clear the
 * local file, append each day with ArquivoTransacional, upload, then record status in
 * nielseniq_transac. Stored host, user and password are decoded with the AES helpers at the end,
 * which also encode the store code put in file names and lines.
 */
using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using Renci.SshNet;
using System;
using System.ComponentModel.Design.Serialization;
using System.Data;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net.Http;
using System.Net.NetworkInformation;
using System.Reflection;
using System.Runtime.InteropServices.ComTypes;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Threading;
using System.Xml.Serialization;
using EvneNex.DB;
using DBHelper = EvneNex.DB.DBHelper;
using static LinearMonitorCommons.DB.DBHelper;

namespace MideZo.Modules.Processamentos.NielsenIQ
{
    public sealed class NielsenIQExporter : BaseProcessamento
    {
        public override int Id()
        {
            return 122;
        }

        public override string Descricao()
        {
            return "NilIQ (interno)";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Integracoes;
        }

        public override bool ExecutaEmParalelo()
        {
            return false;
        }

        public override void OnConfigure()
        {
            ///Agenda Processo NilIQ as 12h
            base.OnConfigure();
            Habilitado = true;
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = false;
            // After the first run the job repeats every 3600 seconds, on error too; since
            // Processar only sends on Tuesdays, each hourly Tuesday run can send one more pending
            // week.
            Intervalo = 3600;
            IntervaloErro = 3600;
            // The first run falls on the day after configuration, not on the same day.
            PrevisaoExecucao = Helper.SetTime(DateTime.Now.AddDays(1), 12, 0, 0);
        }

        public override void Executar(Processamento processamento)
        {
            try
            {
                // inicia tabelas
                CriarEstrutura();

                // Resends run before the weekly send, and their errors are only logged here, so a
                // failed resend does not stop the weekly path.
                try
                {
                    //BACKDATA
                    ProcessarBackData();
                }
                catch (Exception ex)
                {
                    DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                }

                // Lists companies that are enabled and have repository, user and password filled;
                // a result of "0" or empty is taken as none configured and ends the run with an
                // alert before any weekly send.
                string empresas = DBHelper.LerNome("nielseniq_conf", "habilitado = 1 and repositorio <> '' and user <> '' and pass <> ''", "empresa");

                if (empresas == "0" || empresas == "")
                {
                    throw new MonitorException("NielIQ - Nenhuma empresa habilitada (nielseniq_conf)", MonitorExceptionEnum.Types.Alerta, Util.NumeroErroParametroDesconfigurado);
                }

                // Atualiza is only called when Processar returns true; on other weekdays Processar
                // throws, so those runs end in RegistraFalha with the alert instead.
                if (Processar())
                    processamento.Atualiza();
            }
            catch (Exception ex)
            {
                // Any exception, including the configuration and weekday alerts, is recorded on
                // the processamento instead of leaving this method.
                if (processamento != null)
                    processamento.RegistraFalha(ex);
            }
        }

        public override bool Processar()
        {
            try
            {
                if (Helper.DataSistema().Date.DayOfWeek == System.DayOfWeek.Tuesday)
                {
                    //envio de terça a terça dos últimos 7 dias.

                    string cmd;
                    // This query filters only on habilitado, so every enabled company is visited
                    // in empresa order, even one Executar's check would not count.
                    cmd = "select repositorio, port, user, pass, empresa, ultimoenvio from nielseniq_conf where habilitado = 1 order by empresa";
                    using (var conn = LinearMonitorCommons.DB.DBHelper.ConexaoBD())
                    {
                        using (IDataReader readerc = LinearMonitorCommons.DB.DBHelper.RecuperaReader(cmd, conn))
                        {
                            while (readerc.Read())
                            {
                                //Recupera dados do envio anterior
                                DateTime dataUltimoEnvio, dataInicial, dataFinal;
                                // The flag is static and set by ArquivoTransacional; resetting it
                                // per company keeps an earlier company's lines from triggering
                                // this company's upload.
                                bGerouArquivo = false;
                                ftpServer = Decrypt(readerc.GetString(0));
                                ftpPort = readerc.GetInt32(1);
                                ftpUsername = Decrypt(readerc.GetString(2));
                                ftpPassword = Decrypt(readerc.GetString(3));
                                // With empty paths UploadFile only connects and disconnects,
                                // probing the server with this company's credentials; a failed
                                // connection makes it throw, which ends the loop for the remaining
                                // companies.
                                bool ftpAcessivel = UploadFile("", "");
                                if (ftpAcessivel == false)
                                {
                                    throw new MonitorException("FTP inacessível para envio do arquivo", MonitorExceptionEnum.Types.Alerta, Util.NumeroErroParametroDesconfigurado);
                                }
                                // empresa is read as a 16-bit value, matching its SMALLINT column,
                                // and serves as the company code in every query, file name and
                                // status row that follows.
                                short filial = readerc.GetInt16(readerc.GetOrdinal("empresa"));
                                if (readerc.IsDBNull(readerc.GetOrdinal("ultimoenvio")))
                                {
                                    // With no previous send the Sunday before the last finished
                                    // week is used, so that week is the first one sent.
                                    dataUltimoEnvio = Helper.DataSistema().Date.AddDays(-9);
                                }
                                else
                                {
                                    dataUltimoEnvio = readerc.GetDateTime(readerc.GetOrdinal("ultimoenvio"));
                                }

                                // Example: a last send on a Sunday two weeks back gives
                                // dataInicial on the following Monday and dataFinal six days later
                                // on a Sunday, one full Monday to Sunday week.
                                dataInicial = RecuperaDataInicio(dataUltimoEnvio);
                                dataFinal = dataInicial.AddDays(6);

                                // Only a week that started more than seven days before today is
                                // sent. On a Tuesday, if the last week sent ended on the Sunday
                                // two days ago, the next start is yesterday's Monday and this test
                                // fails, so nothing more goes out until the following week.
                                if (dataInicial < Helper.DataSistema().Date.AddDays(-7))
                                {
                                    // idNomeArq must be set before RecuperaNomeArquivo and
                                    // ApagaArquivo run, since both use it in the file name and the
                                    // delete pattern.
                                    idNomeArq = "_TLOG_";
                                    ftpDiretorio = "/DELIVERY/WEEKLY/";

                                    //nome do arquivo do intervalo do envio
                                    string arquivo = RecuperaNomeArquivo(filial, dataInicial);
                                    //apaga arquivos do intervalo do envio
                                    ApagaArquivo();

                                    if (dataInicial <= dataFinal)
                                    {
                                        // All seven days append to the same file; a day that fails
                                        // is logged and the remaining days still run.
                                        for (var data = dataInicial; data <= dataFinal; data = data.AddDays(1))
                                        {
                                            try
                                            {
                                                ArquivoTransacional(filial, data, arquivo);
                                            }
                                            catch (Exception ex)
                                            {
                                                DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                                            }
                                        }
                                    }
                                    // Upload happens only when at least one line was written;
                                    // otherwise ultimoenvio stays as it was, so the same week is
                                    // selected again on the next run.
                                    if (bGerouArquivo == true)
                                    {
                                        if (UploadFile(arquivo, ftpDiretorio + Path.GetFileName(arquivo)))
                                        {
                                            // bfim true moves ultimoenvio to dataFinal, so the
                                            // next run starts from the following Monday.
                                            StatusDataTransac(filial, dataFinal, "OK", true);
                                        }
                                        else
                                        {
                                            // ultimoenvio is left unchanged here, so the same week
                                            // is chosen again on the next run.
                                            StatusDataTransac(filial, dataInicial, "ERR");
                                        }
                                        // The local file is removed after the upload attempt so
                                        // the next company starts without it.
                                        ApagaArquivo();
                                    }
                                }
                            }
                        }
                    }

                    return true;
                }
                else
                {
                    // On any other weekday the run fails with an alert that includes the weekday
                    // number, Sunday being 0.
                    throw new MonitorException("Regra de negócio - Envio a partir de terça-feira. Dia atual " + ((int)Helper.DataSistema().Date.DayOfWeek).ToString(), MonitorExceptionEnum.Types.Alerta, Util.NumeroErroParametroDesconfigurado);
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        public void ProcessarBackData()
        {
            try
            {
                bGerouArquivo = false;
                DateTime dataInicial, dataFinal;
                string cmd;
                // Picks every company with both resend dates set, whether or not habilitado is on.
                cmd = "select repositorio, port, user, pass, empresa, reenvioinicio, reenviofinal from nielseniq_conf where reenvioinicio IS NOT null AND reenviofinal IS NOT null order by empresa";
                using (var conn = LinearMonitorCommons.DB.DBHelper.ConexaoBD())
                {
                    using (IDataReader readerc = LinearMonitorCommons.DB.DBHelper.RecuperaReader(cmd, conn))
                    {
                        while (readerc.Read())
                        {
                            bGerouArquivo = false;
                            //Recupera dados do envio anterior
                            ftpServer = Decrypt(readerc.GetString(0));
                            ftpPort = readerc.GetInt32(1);
                            ftpUsername = Decrypt(readerc.GetString(2));
                            ftpPassword = Decrypt(readerc.GetString(3));
                            bool ftpAcessivel = UploadFile("", "");
                            if (ftpAcessivel == false)
                            {
                                throw new MonitorException("FTP inacessível para envio do arquivo", MonitorExceptionEnum.Types.Alerta, Util.NumeroErroParametroDesconfigurado);
                            }

                            short filial = readerc.GetInt16(readerc.GetOrdinal("empresa"));
                            // The resend range is taken straight from the row and is not aligned
                            // to weeks; the file name below uses the week of dataFinal.
                            dataInicial = readerc.GetDateTime(readerc.GetOrdinal("reenvioinicio"));
                            dataFinal = readerc.GetDateTime(readerc.GetOrdinal("reenviofinal"));

                            // Resend files carry the _BACKDATA_ tag and go to their own remote
                            // directory, so ApagaArquivo here only removes resend files.
                            idNomeArq = "_BACKDATA_";
                            ftpDiretorio = "/DELIVERY/NOVO SETS/";

                            //nome do arquivo do intervalo do envio
                            string arquivo = RecuperaNomeArquivo(filial, dataFinal);
                            //apaga arquivos do intervalo do envio
                            ApagaArquivo();

                            if (dataInicial <= dataFinal)
                            {
                                for (var data = dataInicial; data <= dataFinal; data = data.AddDays(1))
                                {
                                    try
                                    {
                                        // backdata true makes ArquivoTransacional skip its per-day
                                        // status rows, so only the final status below is stored,
                                        // as tipo 2.
                                        ArquivoTransacional(filial, data, arquivo, true);
                                    }
                                    catch (Exception ex)
                                    {
                                        DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                                    }
                                }
                            }
                            if (bGerouArquivo == true)
                            {
                                if (UploadFile(arquivo, ftpDiretorio + Path.GetFileName(arquivo)))
                                {
                                    // bfim is false, so ultimoenvio and the weekly schedule are
                                    // untouched by a resend.
                                    StatusDataTransac(filial, dataFinal, "BACKDATA OK", false, 2);
                                }
                                else
                                {
                                    StatusDataTransac(filial, dataInicial, "BACKDATA ERR", false, 2);
                                    // Returning here skips clearing the resend dates and leaves
                                    // later companies for another run, so the same range is tried
                                    // again next time.
                                    return;
                                }
                                ApagaArquivo();
                            }
                            else
                            {
                                // When no day produced a line, a status row is stored on the first
                                // day and the range is still cleared after this branch.
                                StatusDataTransac(filial, dataInicial, "BACKDATA ARQ. NÃO GERADO", false, 2);
                            }

                            // BD alterado - Dados de envio removidos no sucesso do envio
                            DBHelper.ExecutaInstrucaoSQL("update `nielseniq_conf` set reenvioinicio = null, reenviofinal = null where empresa = " + readerc.GetInt16(readerc.GetOrdinal("empresa")).ToString());
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        private static void ApagaArquivo()
        {
            try
            {
                // Generated names end in ".TXT".
                string[] arquivos = Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "ORBITA*" + idNomeArq + "*.TXT");

                // Every matching file in the application directory is removed, whichever company
                // it belongs to; each delete waits five seconds first, and any error is ignored.
                foreach (string item in arquivos)
                {
                    try
                    {
                        Thread.Sleep(5000);
                        File.Delete(item);
                    }
                    catch
                    {
                    }
                }
            }
            catch
            {
            }
        }

        private static void ArquivoTransacional(int filial, DateTime data, string arquivo, bool backdata = false)
        {
            StringBuilder linha = new StringBuilder();
            string loja = "";

            try
            {
                // The writer appends, so the days of a range accumulate in one file; opening it
                // also creates the file when the day has no rows.
                using (StreamWriter w = new StreamWriter(arquivo, true))
                {
                    // The store code is read and encrypted once per day and replaces the LOJA
                    // column in every line.
                    loja = CriptografaLoja(filial);
                    // An empty query means the month's sales or payment log table does not exist.
                    string _Str_Query = RecuperarQuery(filial, data);

                    if (_Str_Query != "")
                    {
                        using (var connection = LinearMonitorCommons.DB.DBHelper.ConexaoBD())
                        {
                            using (IDataReader reader = LinearMonitorCommons.DB.DBHelper.RecuperaReader(_Str_Query, connection))
                            {
                                while (reader.Read())
                                {
                                    linha.Clear();
                                    try
                                    {
                                        // Each column is read as text, stripped of ';' and
                                        // trailing spaces, and followed by ';', so every line ends
                                        // with a separator; column 1 is the '1' placeholder from
                                        // the query, replaced by the encrypted store code.
                                        for (int entryIndex = 0; entryIndex < reader.FieldCount; entryIndex++)
                                        {
                                            if (entryIndex == 1)
                                            {
                                                linha.Append(loja);
                                            }
                                            else
                                            {
                                                linha.Append(reader.GetString(entryIndex).Replace(";", "").TrimEnd());
                                            }
                                            linha.Append(";");
                                        }

                                        w.WriteLine(linha.ToString());
                                        // Set after each written line; the caller checks it to
                                        // decide whether to upload.
                                        bGerouArquivo = true;
                                    }
                                    catch (Exception ex)
                                    {
                                        // A row that fails is logged and skipped, and the rest of
                                        // the day continues.
                                        DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                                    }
                                }
                            }
                        }
                        if (backdata != true)
                        {
                            // Weekly days get a PROC status row of tipo 1 even when the query
                            // returned no rows.
                            StatusDataTransac(filial, data, "PROC");
                        }
                    }
                    else if (backdata != true)
                    {
                        StatusDataTransac(filial, data, "logvenda ou logfin não encontrada para a data");
                        // This clears the shared flag even if earlier days of the week wrote
                        // lines; only a later day that writes a line sets it again before the
                        // caller checks it.
                        bGerouArquivo = false;
                    }
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                // Errors opening the file or running the query are logged and rethrown to the
                // caller's per-day catch.
                throw;
            }
        }

        private static void StatusDataTransac(int filial, DateTime data, string obs, bool bfim = false, int tipo = 1)
        {
            try
            {
                if (bfim)
                {
                    // Only on a completed send: ultimoenvio becomes the given date, which
                    // RecuperaDataInicio starts from on the next run.
                    DBHelper.ExecutaInstrucaoSQL(string.Format("update nielseniq_conf set ultimoenvio = '{0}' where empresa = {1}", Helper.FormataData(data), filial));
                }
                // REPLACE depends on the (empresa, data, tipo) key from CriarEstrutura: a second
                // status for the same company, day and tipo overwrites the first, while weekly
                // rows (1) and resend rows (2) coexist.
                DBHelper.ExecutaInstrucaoSQL(string.Format(@"replace into nielseniq_transac (empresa, data, tipo, obs) values 
                                    ({0}, '{1}','{2}','{3}')", filial, Helper.FormataData(data), tipo, obs));
                if (bfim)
                {
                    // After a completed send, weekly rows dated before the given date are removed,
                    // keeping the row just written and any later ones; resend rows are kept.
                    DBHelper.ExecutaInstrucaoSQL(string.Format(@"delete from nielseniq_transac where empresa = {0} and tipo = 1 and data < '{1}'", filial, Helper.FormataData(data)));
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        private static string RecuperarQuery(int filial, DateTime data)
        {
            try
            {
                // Obter o mês e o ano da data informada
                int mes = data.Month;
                int ano = data.Year;
                // Two-digit year used in both table names.
                ano %= 100;

                // Montar os nomes das tabelas
                string tabelaLogVenda = $"log{filial:000}venda{mes:00}{ano:00}";
                // The two names order month and year differently: company 5 in month 3 of a year
                // ending in 25 gives log005venda0325 and log005fin2503.
                string tabelaLogFin = $"log{filial:000}fin{ano:00}{mes:00}";

                if (!LinearMonitorCommons.Model.BaseModel.TabelaExiste(tabelaLogFin)
                    || !LinearMonitorCommons.Model.BaseModel.TabelaExiste(tabelaLogVenda))
                {
                    // The empty string tells ArquivoTransacional the month has nothing to export.
                    return "";
                }

                // Construindo a consulta SQL dinamicamente
                string query = $@"
                    SELECT concat(lv.`data`, ' ', lv.hora) DATA, 
                        '1' LOJA,
                        lv.caixa CAIXA,
                        lv.cupom TICKET,
                        replace(sum(lf.valor), ',', '.') TOTAL_COMPRA,
                        lv.consumidor CONSUMIDOR,
                        lf.descricao FORMA_PAGAMENTO,
                        lv.codbusca COD_BARRAS,
                        lv.codprod COD_INTERNO,
                        replace(es1p.es1_desc, ';', '') DESCRICAO_ITEM,
                        replace(lv.quant, ',', '.') QUANT,
                        replace(lv.prunit, ',', '.') PR_UNIT,
                        replace(lv.total, ',', '.') PR_TOTAL,
                        replace(lv.desconto, ',', '.') DESCONTO,
                        if(ISNULL(f.tab_desc), '', f.tab_desc) CATEGORIA
                    FROM {tabelaLogVenda} lv
                    INNER JOIN {tabelaLogFin} lf ON lf.data = lv.`data` AND lf.caixa = lv.caixa AND lf.cupom = lv.cupom
                    INNER JOIN es1p ON es1p.es1_cod = lv.codprod
                    LEFT JOIN st_familia f ON f.tab_cod = es1p.es1_familia
                    WHERE lv.tipo = '1' AND lf.tipo = 3 AND lv.DATA = '{Helper.FormataData(data)}'
                    GROUP BY lv.data, lv.caixa, lv.cupom, lv.item
                    order by lv.data, lv.hora";

                // The query joins sales lines to payment rows of the same day, register and
                // ticket; grouping by item sums the payment values per sales line, and decimal
                // commas are turned into dots.
                return query;
            }
            catch
            {
                throw;
            }
        }

        private string RecuperaNomeArquivo(int filial, DateTime data)
        {
            try
            {
                int ano = data.Year;

                // Builds ORBITA, the four-digit year, the two-digit week from GetNumeroDaSemana,
                // _V2, the idNomeArq tag and the encrypted store code, in the application
                // directory; ApagaArquivo's ORBITA*tag*.TXT pattern matches these names.
                return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ORBITA" + ano.ToString("0000") + GetNumeroDaSemana(data).ToString("D2") + "_V2" + idNomeArq + CriptografaLoja(filial) + ".TXT");
            }
            catch
            {
                throw;
            }
        }

        private static string CriptografaLoja(int filial)
        {
            try
            {
                // Reads emp_cgc of the company row and returns it AES-encrypted and
                // Base64url-encoded; the fixed IV makes the result the same on every call, so it
                // can be used in file names.
                var codloja = DBHelper.LerNome("empresa", "emp_codigo = " + filial, "emp_cgc");
                return Encrypt(codloja);
            }
            catch
            {
                throw;
            }
        }

        private DateTime RecuperaDataInicio(DateTime ultEnvio)
        {
            DateTime dataInicial;

            try
            {
                // By default the start is the day after the last send.
                dataInicial = ultEnvio.AddDays(1);

                // When the last send is at least a week old, the start moves forward to a Monday
                // (DayOfWeek 1). Examples: a Sunday last send gives Monday, unchanged; a Thursday
                // gives Friday, day 5, plus 3 days to Monday; a Saturday gives Sunday, day 0, plus
                // 8 days, the second Monday after it.
                if (ultEnvio <= Helper.DataSistema().Date.AddDays(-7))
                {
                    int dayOfWeek = (int)dataInicial.DayOfWeek;

                    if (dayOfWeek != 1)
                    {
                        dataInicial = dataInicial.AddDays(8 - dayOfWeek);
                    }
                }
                else
                {
                    // For a recent last send, Sunday counts as 7 and dataIni is dataInicial minus
                    // its weekday number; for example, Wednesday (3) minus 3 gives the Sunday
                    // before it.
                    int dayOfWeek = (int)dataInicial.DayOfWeek;
                    
                    if (dayOfWeek == 0)
                    {
                        dayOfWeek = 7;
                    }

                    DateTime dataIni = dataInicial.AddDays(dayOfWeek * -1);
                    if (ultEnvio < dataIni)
                    {
                        dataInicial = dataIni.AddDays(-7);
                    }

                }
                return dataInicial;
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        private void CriarEstrutura()
        {
            //Cria campos necessários
            try
            {
                // Both tables are created only if absent: nielseniq_conf holds one row per company
                // with its encoded connection data and send dates, and nielseniq_transac holds
                // status rows per company and day.
                DBHelper.ExecutaInstrucaoSQL(@"CREATE TABLE if NOT EXISTS `nielseniq_conf` (
	                `empresa` SMALLINT(3) NOT NULL DEFAULT '0',
	                `habilitado` INT(1) NULL DEFAULT NULL,
	                `repositorio` CHAR(250) NULL DEFAULT NULL COLLATE 'latin1_swedish_ci',
	                `user` CHAR(250) NULL DEFAULT NULL COLLATE 'latin1_swedish_ci',
	                `pass` CHAR(250) NULL DEFAULT NULL COLLATE 'latin1_swedish_ci',
	                `ultimoenvio` DATE NULL DEFAULT NULL,
	                `reenvioinicio` DATE NULL DEFAULT NULL,
	                `reenviofinal` DATE NULL DEFAULT NULL,
	                PRIMARY KEY (`empresa`))");
                DBHelper.ExecutaInstrucaoSQL(@"CREATE TABLE if NOT EXISTS `nielseniq_transac` (
	                `id` INT(10) NOT NULL AUTO_INCREMENT,
	                `empresa` INT(10) NOT NULL DEFAULT '0',
	                `data` DATE NOT NULL,
	                `obs` CHAR(250) NULL DEFAULT NULL COLLATE 'latin1_swedish_ci',
	                PRIMARY KEY (`empresa`, `data`),
	                INDEX `id` (`id`) )COLLATE='latin1_swedish_ci'");
                // Each ALTER has its own catch, so one that fails, as when it was already applied,
                // does not stop the rest.
                try
                {
                    // Adds tipo and widens the key to (empresa, data, tipo), which
                    // StatusDataTransac's REPLACE needs to keep weekly and resend rows apart.
                    DBHelper.ExecutaInstrucaoSQL(@"ALTER TABLE `nielseniq_transac`
	                ADD COLUMN `tipo` SMALLINT(1) NOT NULL DEFAULT '1' AFTER `data`,
	                DROP PRIMARY KEY,
	                ADD PRIMARY KEY(`empresa`, `data`, `tipo`)");
                }
                catch
                { }
                try
                {
                    // Renames column reenvioinico to reenvioinicio, the name ProcessarBackData
                    // reads.
                    DBHelper.ExecutaInstrucaoSQL(@"ALTER TABLE `nielseniq_conf` CHANGE COLUMN `reenvioinico` `reenvioinicio` DATE NULL DEFAULT NULL AFTER `ultimoenvio`");
                }
                catch
                { }
                try
                {
                    // Adds the port column read by both send paths, defaulting to 46422 like
                    // ftpPort.
                    DBHelper.ExecutaInstrucaoSQL(@"ALTER TABLE `nielseniq_conf` ADD COLUMN `Port` INT(6) NULL DEFAULT '46422' AFTER `repositorio`");
                }
                catch
                { }

                //Alimenta tabela principal do módulo nielsen
                DBHelper.ExecutaInstrucaoSQL(@"UPDATE monitor_processamentos SET periodicidade = 0, intervalo = 3600, intervalo_erro = 3600, habilitado = 1 WHERE id_processamento = 122 and periodicidade = 7");
            }
            catch { }
        }

        public static int GetNumeroDaSemana(DateTime data)
        {
            try
            {
                CultureInfo cultura = CultureInfo.CurrentCulture;
                // Weeks start on Sunday and week 1 is the first with at least four days in the
                // year, using the current culture's calendar; the Monday start of a weekly send
                // falls in the week that began the Sunday before it.
                return cultura.Calendar.GetWeekOfYear(
                    data, CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Sunday);
            }
            catch
            {
                throw;
            }
        }

        #region Enviar documento para ftp

        private static readonly HttpClient client = new HttpClient();
        /// <summary>
        /// Key string for Encrypt and Decrypt; its UTF-8 byte length must be a valid AES key size.
        /// </summary>
        private static string Key = "CHAVE_AES_16BYTE";
        /// <summary>
        /// Connection settings are overwritten for each company row before UploadFile is called; as
        /// statics they are shared by every instance and by both send paths.
        /// </summary>
        private static string ftpServer = "";
        /// <summary>
        /// Port used until the first company row is read.
        /// </summary>
        private static int ftpPort = 46422;
        private static string ftpUsername = "";
        private static string ftpPassword = "";
        private static string ftpDiretorio = "";
        /// <summary>
        /// File-name tag, _TLOG_ for weekly sends and _BACKDATA_ for resends; it also limits what
        /// ApagaArquivo deletes.
        /// </summary>
        private static string idNomeArq = "";
        /// <summary>
        /// Set by ArquivoTransacional when a line is written, reset per company and read before
        /// uploading.
        /// </summary>
        private static bool bGerouArquivo = false;

        private static bool UploadFile(string filePath, string PatchFile)
        {
            try
            {
                using (var sftp = new SftpClient(ftpServer, ftpPort, ftpUsername, ftpPassword))
                {
                    sftp.Connect();

                    // An empty filePath turns the call into a connection check only.
                    if (filePath != "")
                    {
                        // Five-second pauses surround the upload.
                        Thread.Sleep(5000);

                        // FileMode.Open requires the local file to exist; PatchFile is the full
                        // remote path, directory plus file name.
                        using (var fileStream = new FileStream(filePath, FileMode.Open))
                        {
                            sftp.UploadFile(fileStream, PatchFile);
                        }
                        Thread.Sleep(5000);
                    }
                    if (sftp.IsConnected)
                    {
                        sftp.Disconnect();
                    }
                }
                // Returns true whenever the call completes; any failure is logged and rethrown, so
                // callers get an exception instead of false.
                return true;
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                throw;
            }
        }
        /// <summary>
        /// Exclui arquivo do FTP caso exista
        /// </summary>
        private static bool DeleteFileIfExists(SftpClient sftp, string remoteFilePath)
        {
            try
            {
                // Returns true only when the remote path existed and was deleted; errors are
                // logged and give false instead of an exception.
                if (sftp.Exists(remoteFilePath))
                {
                    sftp.DeleteFile(remoteFilePath);
                    return true;
                }
                return false;
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                return false;
            }
        }
        #endregion

        #region método de criptografia

        /// <summary>
        /// Encrypts, then Base64url-encodes, so the result contains only letters, digits, '-' and
        /// '_' and fits in a file name.
        /// </summary>
        public static string EncryptToSafeFileName(string plainText, string key)
        {
            byte[] encryptedData = EncryptStringToBytes_Aes(plainText, key);

            return Base64UrlEncode(encryptedData);
        }
        /// <summary>
        /// Reverses EncryptToSafeFileName; input it did not produce can make decoding or decryption
        /// throw.
        /// </summary>
        public static string DecryptFromSafeFileName(string encryptedText, string key)
        {
            byte[] encryptedData = Base64UrlDecode(encryptedText);

            return DecryptStringFromBytes_Aes(encryptedData, key);
        }
        private static byte[] EncryptStringToBytes_Aes(string plainText, string key)
        {
            // With the default PKCS7 padding, plaintext of up to 15 bytes becomes one 16-byte
            // block.
            using (Aes aes = Aes.Create())
            {
                aes.Key = Encoding.UTF8.GetBytes(key); // A chave precisa ter 16, 24 ou 32 bytes (128, 192 ou 256 bits)
                aes.IV = new byte[16]; // IV fixo (16 bytes de zeros) para manter a saída determinística

                ICryptoTransform encryptor = aes.CreateEncryptor(aes.Key, aes.IV);

                using (MemoryStream ms = new MemoryStream())
                {
                    using (CryptoStream cs = new CryptoStream(ms, encryptor, CryptoStreamMode.Write))
                    using (StreamWriter sw = new StreamWriter(cs))
                    {
                        sw.Write(plainText);
                    }

                    // Read after the writer and CryptoStream are disposed, which flushes the final
                    // padded block into ms.
                    return ms.ToArray();
                }
            }
        }
        private static string DecryptStringFromBytes_Aes(byte[] cipherText, string key)
        {
            using (Aes aes = Aes.Create())
            {
                aes.Key = Encoding.UTF8.GetBytes(key);
                aes.IV = new byte[16]; // Mesma IV fixo usado para criptografar

                ICryptoTransform decryptor = aes.CreateDecryptor(aes.Key, aes.IV);

                using (MemoryStream ms = new MemoryStream(cipherText))
                using (CryptoStream cs = new CryptoStream(ms, decryptor, CryptoStreamMode.Read))
                using (StreamReader sr = new StreamReader(cs))
                {
                    // The reader and the writer both default to UTF-8, so text round-trips between
                    // the two methods.
                    return sr.ReadToEnd();
                }
            }
        }
        private static string Base64UrlEncode(byte[] input)
        {
            // Example: 16 bytes give 24 characters ending in '==', which become 22 after
            // stripping.
            return Convert.ToBase64String(input)
                         .Replace('+', '-')
                         .Replace('/', '_')
                         .Replace("=", ""); // Remove padding '=' desnecessário
        }
        private static byte[] Base64UrlDecode(string input)
        {
            string base64 = input.Replace('-', '+').Replace('_', '/');

            // Restores the stripped padding: length 22 (22 % 4 = 2) gets '==', a remainder of 3
            // gets '=', a remainder of 0 needs none, and a remainder of 1 is left for
            // Convert.FromBase64String to reject.
            switch (base64.Length % 4)
            {
                case 2: base64 += "=="; break;
                case 3: base64 += "="; break;
            }

            return Convert.FromBase64String(base64);
        }

        /// <summary>
        /// Both wrappers apply the class key: Decrypt decodes the stored connection fields, and
        /// Encrypt produces the store code used in file names and lines.
        /// </summary>
        public static string Encrypt(string plainText)
        {
            return EncryptToSafeFileName(plainText, Key);
        }
        public static string Decrypt(string plainText)
        {
            return DecryptFromSafeFileName(plainText, Key);
        }

        #endregion

    }
}
