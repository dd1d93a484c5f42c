/*
 Classe responsável por executar todos os processos relacionados ao painel da NFCe
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using ConsomeWS.Services.NFCe;
using LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao;
using CydeRo;
using CydeRo.Interfaces;
using CydeRo.Model;
using CydeRo.Services;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;
using EvneNex.Model.DTOs;
using EvneNex.Services;

namespace ConsomeWS
{
    [Guid("D48ECC91-912D-4B69-9775-F6B12DD651B6")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [ComVisible(true)]
    public partial class clsGeralNFCe
    {
        /// <summary>
        /// Used by TabelaInutilizacao to search for numbering gaps; created once per instance in
        /// the constructor.
        /// </summary>
        private readonly InutilizacaoService _inutilizacaoService;
        /// <summary>
        /// Static, so the gap form built by RegistrosInutilizacao is shared by every instance of
        /// this class and stays reachable from AbrirTelaInutilizacao and
        /// ProcessarTodasInutilizacoes.
        /// </summary>
        private static Inutilizacao _formInutilizacao;
        public clsGeralNFCe()
        {
            _inutilizacaoService = new InutilizacaoService();
        }

        /// <summary>
        /// Each element of info is turned into a string and split on '|' into store, register,
        /// series, first number and last number, in that order. Each range is voided through the
        /// web service, and one record per range is appended to the result. Each record starts with
        /// '|' and has its fields separated by ';'. For example, two input ranges yield
        /// "|1;...|2;...". An empty info returns an empty string.
        /// </summary>
        public string InutilizarSaltos(dynamic info)
        {
            var campos = new List<string>();
            string respInut = "";
            // One-based position of the range in the input, written as the first field of its
            // result record.
            int i = 0;
            foreach (dynamic v in info)
            {
                i++;
                string vals = v.ToString();
                // Fewer than five fields makes the indexing below throw; fields after the fifth
                // are ignored.
                campos = vals.Split('|').ToList();

                // Inutilizado starts false and becomes true only when the service answer carries
                // one of the accepted statuses, so an inactive register or a missing answer
                // reports 0 in the last field.
                var lacuna = new WSLacuna
                {
                    nLojaNFCe = Convert.ToInt32(campos[0]),
                    nCaixa = Convert.ToInt32(campos[1]),
                    iSerieNFCe = Convert.ToInt32(campos[2]),
                    lNumNFCeIni = Convert.ToInt64(campos[3]),
                    lNumNFCeFin = Convert.ToInt64(campos[4]),
                    Recriar = false,
                    Inutilizado = false
                };

                // An inactive register skips the service call entirely, and cStat keeps its
                // default value in the result record.
                if (!Util.ValidaCaixaAtivo(lacuna.nCaixa, lacuna.nLojaNFCe))
                {
                    lacuna.xMotivo = "O caixa " + lacuna.nCaixa.ToString() +
                                     " não está ativo no sistema, verifique.";
                }
                else
                {
                    // A new service object is built for each range, so nothing is shared between
                    // iterations.
                    var wsProcessosService = new WSProcessosService(new WebRequestService());
                    // The request is stamped with the current time and carries an empty reason.
                    var inutilizarRequest = new InutilizacaoDto
                    {
                        Caixa = lacuna.nCaixa,
                        Loja = lacuna.nLojaNFCe,
                        SerieNFCe = lacuna.iSerieNFCe.ToString(),
                        NumINI = lacuna.lNumNFCeIni,
                        NumFIM = lacuna.lNumNFCeFin,
                        Data = DateTime.Now,
                        MotivoInut = ""
                    };

                    // A null return means no answer came back and is handled in the else branch
                    // below.
                    var retInutilizacao = wsProcessosService.InutilizarFaixaXML(inutilizarRequest);

                    if (retInutilizacao != null)
                    {
                        var xml = Util.ReadStringByteArray(retInutilizacao.Xml);
                        lacuna.cStat = retInutilizacao.Response.infInut.cStat;
                        lacuna.xMotivo = retInutilizacao.Response.infInut.xMotivo;
                        // Any of these three status codes marks the range as voided; any other
                        // code is still reported with its message, but the flag stays 0.
                        if (retInutilizacao.Response.infInut.cStat == 102 ||
                            retInutilizacao.Response.infInut.cStat == 206 ||
                            retInutilizacao.Response.infInut.cStat == 563)
                            lacuna.Inutilizado = true;
                    }
                    else
                    {
                        lacuna.xMotivo =
                            "Não foi possível receber um retorno SEFAZ \r\nAs numerações não foram inutilizadas.\r\nVerifique sua comunicação.";
                    }
                }

                // The flag is written as 1 or 0, and the service message is inserted unchanged
                // between the ';' separators.
                respInut +=
                    $"|{i};{lacuna.nLojaNFCe};{lacuna.nCaixa};{lacuna.lNumNFCeIni};{lacuna.lNumNFCeFin};" +
                    $"{lacuna.cStat};{lacuna.xMotivo};{Convert.ToInt32(lacuna.Inutilizado)}";
            }

            return respInut;
        }

        /// <summary>
        /// Parses strData as a date and asks clsGeralPainel to process pending GED items for that
        /// date and branch; the outcome goes back through strRetorno and the returned boolean.
        /// </summary>
        public bool ProcessarPendentesGed(string strData, int Filial, ref string strRetorno)
        {
            DateTime data = Convert.ToDateTime(strData);
            object respostaGED = null;
            object ged = null;

            clsGeralPainel.ProcessarPendentesGED(ref respostaGED, ref ged, data, Filial);
            dynamic resposta = respostaGED;
            // An answer that carries a status means the command was refused, so its status and
            // reason are returned with false. No answer, or an answer without a status, counts as
            // the command having been sent.
            if (resposta != null && resposta.cStat != null)
            {
                strRetorno = "Não foi possível executar o comando.\nRetorno: " + resposta.cStat + " - " + resposta.xMotivo;
                return false;
            }
            else
            {
                strRetorno = "Um comando para execução do processamento de Pendentes GED, foi enviado ao Serviço WSLinear.";
                return true;
            }
        }


        /// <summary>
        /// Exports the XMLs of one store recorded between two dates, optionally narrowed to a
        /// series and a number range, while a wait form shows progress. Records live in monthly
        /// tables, so only a range within a single month is exported; a range spanning two months
        /// just closes the wait form and does nothing else.
        /// </summary>
        public void ExportarXMLs(string strDtInicial, string strDataFinal, int Loja, string PathExportacao,
            bool ExportanumeroCaixa, string Serie = "", long NumIni = -1, long NumFim = -1)
        {
            Carregamento frmWait = new Carregamento();
            frmWait.Show();
            frmWait.Activate();
            // Gives the wait form a moment to paint before the blocking work starts on this same
            // thread.
            Thread.Sleep(1000);

            DateTime DataIni = Convert.ToDateTime(strDtInicial);
            DateTime DataFim = Convert.ToDateTime(strDataFinal);

            if (DataIni.Month == DataFim.Month && DataIni.Year == DataFim.Year)
            {
                // The table name uses month and two-digit year, so month 7 of a year ending in 25
                // gives wslinear0725_arqs.
                String tabela = $"wslinear{DataFim.ToString("MMyy")}_arqs";
                string sql =
                    $"select data, datahora_rec_ws,chaveNFe,caixa,status_arq,WsNProt_trans, loja,serie,num_nfce,rv,WsCstat, tipo_arq, id, cod_mod from {tabela} where data between '{DataIni.ToString("yyyy-MM-dd")}' and '{DataFim.ToString("yyyy-MM-dd")}' ";
                sql += $" and loja = {Loja}";
                // The number filter is added only when both bounds are given; leaving either at -1
                // omits it.
                if (NumIni != -1 && NumFim != -1) sql += $" and num_nfce between {NumIni} and {NumFim}";
                // Backslashes and single quotes in the series are escaped before it is placed
                // inside the quoted literal; an empty series adds no filter.
                if (Serie != "") sql = $"{sql} and serie = '{Serie?.Replace("\\", "\\\\").Replace("'", "''")}'";

                List<WSRow> dtgRowsInvalidas = new List<WSRow>();
                using (DataTable dt = BaseModel.ExecutaQueryDT(sql))
                {
                    // The export runs through Invoke on the wait form's thread, so the progress
                    // bar and counter label it receives can be updated directly.
                    frmWait.Invoke(new MethodInvoker(() =>
                    {
                        frmWait.lblMensagem.Text = "Exportando XMLs...";
                        string caminhoArquivo = "";
                        // Rows that could not be exported are collected into dtgRowsInvalidas by
                        // reference, and their count decides which message is shown below.
                        NFCeServices.ExportarXmls(dt, PathExportacao, ExportanumeroCaixa, ref dtgRowsInvalidas, ref caminhoArquivo,
                            frmWait.PgrWait, frmWait.lblQtd);
                    }));

                    frmWait.Close();
                    frmWait.Dispose();
                    frmWait = null;

                    // Both outcomes show a warning; only when some rows were left out is the grid
                    // of those rows shown as well.
                    if (dtgRowsInvalidas.Count == 0)
                        MessageBox.Show(
                            "Todos os registros foram enviados para exportação. Os registros que não forem afetados deverão ser verificados manualmente!",
                            "Exportação", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    else
                    {
                        MessageBox.Show(
                            "Nem Todos os registros foram enviados para exportação. Os registros que não forem afetados deverão ser verificados manualmente!",
                            "Exportação", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        clsGeralPainel.MsgBoxGrid("Registros Não Exportados",
                            clsGeralPainel.Tipo_Mensagem_Grid.PadraoWSLinear, dtgRowsInvalidas);
                    }
                }
            }
            else
            {
                frmWait.Close();
                frmWait.Dispose();
            }
        }


        /// <summary>
        /// Opens the GED control window without waiting for it to close. Any failure while creating
        /// or showing it is displayed in a message box and returns false; a failure of the message
        /// box itself also returns false.
        /// </summary>
        public bool AbrirTelaControleGed()
        {
            try
            {
                var frmGed = new ControleGED(0, 0, 0);
                frmGed.Show();
                return true;
            }
            catch (Exception ex)
            {
                try
                {
                    MessageBox.Show(ex.Message + "\n Stack:" + ex.StackTrace);
                }
                catch (Exception e2)
                {
                    return false;
                }

                return false;
            }
        }

        /// <summary>
        /// Replaces the shared gap form with a new one, has it search for and fill the gaps of the
        /// branch and date, and returns the count it reports. ProcessarTodasInutilizacoes uses that
        /// count as its progress maximum. Errors are logged and rethrown to the caller.
        /// </summary>
        public int RegistrosInutilizacao(string strdata, int Filial)
        {
            try
            {
                // Disposing the previous form first keeps at most one gap form alive at a time.
                if (_formInutilizacao != null)
                {
                    _formInutilizacao.Dispose();
                    _formInutilizacao = null;
                }

                _formInutilizacao = new Inutilizacao();
                var data = Convert.ToDateTime(strdata);
                return _formInutilizacao.PesquisarePreencherSaltos(Filial, data);
            }
            catch (Exception e)
            {
                Util.CriarLog("Erro ao obter registros de inutilização pelo Painel NFCe: " + e.Message + " Stack: " +
                              e.StackTrace, "LinearConsomeWS", "RegistrosInutilizacao");
                throw;
            }
        }

        /// <summary>
        /// Shows, as a modal dialog, the gap form filled by the last RegistrosInutilizacao call.
        /// Returns false when no form exists yet, so RegistrosInutilizacao must run first.
        /// </summary>
        public bool AbrirTelaInutilizacao()
        {
            if (_formInutilizacao != null)
            {
                _formInutilizacao.ShowDialog();
                return true;
            }
            else
                return false;
        }


        /// <summary>
        /// Builds the gap list and then voids every gap through the gap form while a wait form
        /// shows progress; the using block disposes the wait form even if voiding throws.
        /// </summary>
        public void ProcessarTodasInutilizacoes(string strdata, int Filial)
        {
            using (Carregamento frmWait = new Carregamento())
            {
                frmWait.Text = "Processamento de Inutilizações";
                // This call also creates _formInutilizacao, so it has to come before the form is
                // used below.
                frmWait.PgrWait.Maximum = RegistrosInutilizacao(strdata, Filial);
                // The gap form stays hidden, and InutilizarSalto voids only through a form that has its window.
                _ = _formInutilizacao.Handle;
                frmWait.Show();
                var pgrwait = frmWait.PgrWait;
                _formInutilizacao.InutilizarTodos(false, pgrwait, frmWait.lblQtd);
                frmWait.Close();
            }
        }

        /// <summary>
        /// These three entry points differ only in the status they pass to ProcessarNFCe.
        /// </summary>
        public void ProcessarContingencias(string strdata, int Filial)
        {
            ProcessarNFCe(strdata, Filial, TipoStatusNFCe.Contingências);
        }

        public void ProcessarRejeicoes(string strdata, int Filial)
        {
            ProcessarNFCe(strdata, Filial, TipoStatusNFCe.Rejeições);
        }

        public void ProcessarPendentes(string strdata, int Filial)
        {
            ProcessarNFCe(strdata, Filial, TipoStatusNFCe.Pendentes);
        }

        /// <summary>
        /// Finds the numbering gaps for the branch and month and writes them into a newly created
        /// table with a time-stamped name, returning that name to the caller. With intervalo, each
        /// gap becomes one row holding its first and last number. Without it, each number in the
        /// gap becomes its own row with a document date.
        /// </summary>
        public string TabelaInutilizacao(string strdata, int iFilial, bool intervalo = true)
        {
            DateTime data = Convert.ToDateTime(strdata);
            List<WSLacuna> saltos = _inutilizacaoService.PesquisarSaltosNumeracao(iFilial, data, false);
            // With spaces removed, the suffix is digits for day, month, year, 12-hour time and
            // second fractions, so calls made at different moments get different table names.
            string sufixo = DateTime.Now.ToString("dd MM yyyy hh mm ss f FF FFF").Replace(" ", "");
            string tabela = "rel_logcfe" + sufixo;
            string sql = $"CREATE TABLE `{tabela}` ";
            if (intervalo)
                sql += "(`id` INT(3) NOT NULL AUTO_INCREMENT,`empresa` INT(3) NOT NULL DEFAULT '0',`caixa` VARCHAR(3) NOT NULL DEFAULT '' COLLATE 'latin1_swedish_ci',`serie` VARCHAR(3) NOT NULL DEFAULT '' COLLATE 'latin1_swedish_ci',`num_inicial` INT(6) NOT NULL DEFAULT '0',`num_final` INT(6) NOT NULL DEFAULT '0',PRIMARY KEY(id));";
            else
                sql += "(`caixa` VARCHAR(3) NOT NULL DEFAULT '' COLLATE 'latin1_swedish_ci',`num_cfe` INT(6) NOT NULL DEFAULT '0',`serie` VARCHAR(3) NOT NULL DEFAULT '' COLLATE 'latin1_swedish_ci',`filial` INT(3) NOT NULL DEFAULT '0',`dt_doc` DATE NOT NULL DEFAULT '0000-00-00');";

            BaseModel.ExecutaQuery(sql);

            // Log table name: branch padded to three digits, then two-digit year and two-digit
            // month, so branch 5 in month 3 of a year ending in 24 gives log005cfe2403.
            string tabelaLog = string.Format("log{0:000}cfe{1}{2:00}", iFilial, data.Year.ToString().Substring(2, 2), data.Month);
            // Fallback document date: the first day of the searched month.
            string dataDoc = string.Format("{0:0000}-{1:00}-01", data.Year, data.Month);

            foreach (WSLacuna salto in saltos)
            {
                if (intervalo)
                {
                    sql = $"insert into {tabela} (empresa, caixa, serie, num_inicial, num_final) " +
                          $"values({salto.nLojaNFCe},{salto.nCaixa},'{salto.iSerieNFCe}',{salto.lNumNFCeIni},{salto.lNumNFCeFin})";
                    BaseModel.ExecutaQuery(sql);
                }
                else
                {
                    // Looks up a dt_doc in the log table for the same register and series with a
                    // number below the gap's last number; a result of "0" keeps the previous date.
                    string dtDoc = DBHelper.LerNome(tabelaLog,
                        $"caixa = '{salto.nCaixa}' and num_cfe < {salto.lNumNFCeFin} and serie = {salto.iSerieNFCe}",
                        "dt_doc", "N", "", "", null);
                    // dataDoc is not reset for each gap, so a gap with no match reuses the date
                    // found for an earlier gap, or else the first-of-month fallback.
                    dataDoc = dtDoc != "0" ? Convert.ToDateTime(dtDoc).ToString("yyyy-MM-dd") : dataDoc;
                    // Both ends are inclusive, so a gap from 10 to 12 inserts three rows.
                    for (long numero = salto.lNumNFCeIni; numero <= salto.lNumNFCeFin; numero++)
                    {
                        sql = $"insert into {tabela} (caixa, num_cfe,serie, filial, dt_doc) " +
                              $"values('{salto.nCaixa}',{numero},'{salto.iSerieNFCe}',{salto.nLojaNFCe},'{dataDoc}');";
                        BaseModel.ExecutaQuery(sql);
                    }
                }
            }

            return tabela;
        }

        /// <summary>
        /// Shared path for contingencies, rejections and pending documents: it shows a wait form,
        /// runs NFCeServices.ProcessarNFCe against the table of the date's month, and then shows a
        /// summary. Errors close the wait form, are logged, and are shown with their stack trace
        /// instead of being passed on.
        /// </summary>
        private void ProcessarNFCe(string strdata, int Filial, TipoStatusNFCe nfceStatus)
        {
            Util.CriarLog($"Iniciando Processamento de {nfceStatus} Painel NFCe");
            var frmWait = new Carregamento();
            try
            {
                string titulo = "Processamento de " + nfceStatus;
                DateTime data = Convert.ToDateTime(strdata);
                string TabelaWS = $"wslinear{data.ToString("MMyy")}_arqs";

                Util.CriarLog("Iniciando Tela de Carregamento - Painel NFCe");

                frmWait.Show();
                frmWait.Activate();

                Thread.Sleep(1000);

                Util.CriarLog("Invokando processo delegado - Painel NFCe");

                frmWait.Invoke(new MethodInvoker(() =>
                {
                    frmWait.lblMensagem.Text = titulo;

                    Util.CriarLog($"Processando NFCes {nfceStatus} - Painel NFCe");
                    string ret = NFCeServices.ProcessarNFCe(Filial, TabelaWS, nfceStatus, frmWait.PgrWait, frmWait.lblQtd);
                    Util.CriarLog($"Processamento NFCes {nfceStatus} Finalizado - Painel NFCe");
                    // An empty return with a progress maximum below 2 means nothing was found; for
                    // example, a Maximum of 1 gives 0 < 1. An empty return with a maximum of 2 or
                    // more means records were queued. Any non-empty return is shown as the
                    // service's own report.
                    if (ret == "" && (frmWait.PgrWait.Maximum - 1) < 1)
                        ret = $"Não foram encontrados registros para o Processamento de {nfceStatus}.";
                    else if (ret == "" && !((frmWait.PgrWait.Maximum - 1) < 1))
                    {
                        ret = $"Registros enviados para a fila de Processamento de {nfceStatus}.";
                    }
                    else ret = $"Retorno Processamento de {nfceStatus}:\n{ret}";

                    MessageBox.Show(frmWait, ret);

                    Util.CriarLog("Fechando tela de carregamento - Painel NFCe");
                    frmWait.Close();
                    frmWait.Dispose();
                    // The lambda shares frmWait with the method, so setting it to null here makes
                    // the null-conditional calls in the catch skip a form that is already
                    // disposed.
                    frmWait = null;
                }));
            }
            catch (Exception ex)
            {
                // Errors during cleanup are swallowed so the original error is still logged and
                // shown.
                try
                {
                    frmWait?.Close();
                    frmWait?.Dispose();
                    frmWait = null;
                }
                catch
                {
                }

                Util.CriarLog("Erro ao realizar processamento " + ex.Message + " " + ex.StackTrace + " - Painel NFCe");
                MessageBox.Show($@"Ocorreu um erro inesperado ao realizar o processamento de {nfceStatus}" +
                                "\nDetalhes: " + ex.Message + " " + ex.StackTrace);
            }
        }

        /// <summary>
        /// Shows a wait message on form, runs action and returns its result, and sets
        /// clsGeralPainel.FecharAguarde in finally whatever the outcome. With async, the action
        /// runs on a pool thread while this thread blocks in Wait. Without async, it runs on the
        /// calling thread.
        /// </summary>
        internal static TResult ExecuteComAguarde<TResult>(Func<TResult> action, Form form,
            string mensagem = "Aguarde, processando...", bool async = true)
        {
            TResult retorno;
            clsGeralPainel.MensagemAguarde(form, mensagem);
            retorno = default(TResult);
            try
            {
                if (async)
                {
                    var task = Task.Run(() =>
                    {
                        try
                        {
                            retorno = action();
                        }
                        catch
                        {
                            throw;
                        }
                    });
                    task.Wait();
                    return retorno;
                }
                else
                {
                    retorno = action();
                    return retorno;
                }
            }
            catch (AggregateException ex)
            {
                // Task.Wait wraps the action's exception in an AggregateException; only the inner
                // exception is rethrown, so callers see the action's own exception type.
                throw ex.InnerException;
            }
            catch (Exception e)
            {
                throw;
            }
            finally
            {
                clsGeralPainel.FecharAguarde = true;
            }
        }

        /// <summary>
        /// Same flow as the generic overload, for actions that return nothing; the wait message is
        /// closed in finally either way.
        /// </summary>
        internal static void ExecuteComAguarde(Action action, Form form,
            string mensagem = "Aguarde, processando...", bool async = true)
        {
            clsGeralPainel.MensagemAguarde(form, mensagem);

            try
            {
                if (async)
                {
                    var task = Task.Run(() =>
                    {
                        try
                        {
                            action();
                        }
                        catch
                        {
                            throw;
                        }
                    });
                    task.Wait();
                }
                else
                {
                    try
                    {
                        action();
                    }
                    catch
                    {
                        throw;
                    }
                }
            }
            catch (AggregateException ex)
            {
                throw ex.InnerException;
            }
            catch (Exception e)
            {
                throw;
            }
            finally
            {
                clsGeralPainel.FecharAguarde = true;
            }
        }
    }
}
