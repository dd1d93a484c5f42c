/*
 * Regenerates missing fiscal documents from a file the user picks, after the user enters a
 * date-based password. The button handler validates input, checks whether a server run is already
 * marked active, asks for the file, and runs one of two readers on a worker thread with Task.Run.
 * Processar_Arquivo_LoteChaves reads 44-character NFCe access keys, looks each one up in the
 * branch's monthly CFe log, lists results in dtgLoteChaves and sends the matches as one batch.
 * Processar_Arquivo_InutFaltantes reads ';' separated void-range lines and sends them as one
 * batch. The readers share state with the handler through executarRecriarXMLsFaltantes and the
 * processamento_id = 2 row.
 */
using System;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.IO;
using System.Diagnostics;
using GalnoNor;
using ZenriVan;
using CydeRo.Model;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;

namespace CydeRo
{
    public partial class FrmPainel
    {
        /// <summary>
        /// Asks for a password that is computed from today's date, then, in the mode picked by
        /// optPendente, optInut or optFaltaLog, lets the user choose a file and processes it off
        /// the UI thread.
        /// </summary>
        private async void button6_Click_1(object sender, EventArgs e)
        {
            dynamic SenhaLinear = Microsoft.VisualBasic.Interaction.CreateObject("LinearSeguranca.clsInicializa");
            // The expected password is obtained from a COM object created late-bound, using
            // today's date with the time part removed by formatting and reparsing.
            string SenhaValidar = SenhaLinear.Licenca.SenhaLinear(Convert.ToDateTime(DateTime.Now.ToString("dd-MM-yyyy")));
            string Prompt = "Para Continuar, é necesário informar a Senha Linear. A senha é obrigatória.";
            string Titulo = "WSLinear";
            string Retorno = "";
            string csql = "";
            int iFilial = 0;
            bool bSerieCaixa = false;
            // The date range and the running-process checks apply only when chkRemoverInut is
            // checked.
            if (chkRemoverInut.Checked)
            {
                if (Convert.ToDateTime(dtDataFinalInut.Text).Date < Convert.ToDateTime(dtDataInicioInut.Text).Date)
                {
                    MessageBox.Show(this, "Data FIM não pode ser menor que a data INÍCIO.", "WSLinear Painel", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return;
                }
                // A value of 2 in processamento_executado for processamento_id = 2 marks a run in
                // progress (Processar_Arquivo_InutFaltantes writes it). Answering Yes resets it to
                // 0; answering No leaves the handler.
                if (Convert.ToInt16(DBHelper.LerNome("wslinear_processamento_dados", "processamento_id = 2", "processamento_executado")) == 2)
                {
                    if (MessageBox.Show("Há um processamento automático já sendo executado. Deseja abortar e realizando nova execução?", "Recriar XMLs Faltantes", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) == DialogResult.Yes)
                    {
                        csql = "update wslinear_processamento_dados set processamento_executado = 0 where processamento_id = 2";
                        BaseModel.ExecutaQuery(csql);
                        executarRecriarXMLsFaltantes = false;
                    }
                    else return;
                }

                // executarRecriarXMLsFaltantes is set after a void batch is sent from this form,
                // so a second start in the same session also asks for confirmation.
                if (executarRecriarXMLsFaltantes)
                {
                    if (MessageBox.Show(this, "ATENÇÃO! Já havia sido inicializado o processamento dos registros, deseja abortar e gerar um novo?", "WSLinear", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                    {
                        executarRecriarXMLsFaltantes = false;
                    }
                    else return;
                }
            }
            // On a computer whose name contains "desenv", the input box is prefilled with the
            // expected password and the title shows it.
            if (SystemInformation.ComputerName.ToLower().IndexOf("desenv") >= 0)
            {
                Retorno = SenhaValidar;
                Titulo += " " + SenhaValidar;
            }
            if (clsGeralPainel.InputBox(Titulo, Prompt, ref Retorno, true) == DialogResult.OK)
            {
                // The typed value is compared with the expected password ignoring case.
                if (Retorno.ToLower() == SenhaValidar.ToLower())
                {
                    try
                    {
                        if (optPendente.Checked)
                        {
                            DlgAbrir.Title = "Abrir arquivo de chaves NFCe";
                            DlgAbrir.DefaultExt = "txt";
                            DlgAbrir.Filter = "txt files (*.txt)|*.txt|All files (*.*)|*.*";
                        }
                        // Void mode needs a branch, because the CSV has no branch column; the
                        // branch is passed to the server along with the rows.
                        if (optInut.Checked)
                        {
                            if (cboFilialXMLFaltante.Text == "")
                            {
                                MessageBox.Show("É necessário selecionar uma filial antes de prosseguir!", "Recriar XML Inutilização", MessageBoxButtons.OK, MessageBoxIcon.Information);
                                return;
                            }
                            else iFilial = Convert.ToInt32(cboFilialXMLFaltante.Text);
                            // The answer becomes bSerieCaixa, which is passed on to the server
                            // batch call.
                            if (MessageBox.Show(this, "Inserir número do caixa como extensão do arquivo exportado?", "Recriar XML NFCe", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                                bSerieCaixa = true;
                            DlgAbrir.Title = "Abrir arquivo CSV com dados das Inutilizações";
                            DlgAbrir.DefaultExt = "CSV";
                            DlgAbrir.Filter = "txt files (*.csv)|*.csv|All files (*.*)|*.*";
                        }
                        DlgAbrir.RestoreDirectory = true;
                        DlgAbrir.FilterIndex = 1;
                        DlgAbrir.CheckFileExists = true;
                        DlgAbrir.CheckPathExists = true;
                        // Cancelling the dialog leaves the path empty, and nothing is processed.
                        txtPathFile.Text = DlgAbrir.ShowDialog() == DialogResult.OK ? DlgAbrir.FileName : "";
                        if (txtPathFile.Text.Trim() != "")
                        {
                            if (optPendente.Checked)
                            {
                                clsGeralPainel.MensagemAguarde(this, "Aguarde, Processando arquivo de chaves NFCe...");
                                // The reader runs on a worker thread, so it touches grid and form
                                // controls only through Invoke; the handler waits here and then
                                // closes the wait message.
                                bool ret = await Task.Run(() => Processar_Arquivo_LoteChaves(txtPathFile.Text));
                                clsGeralPainel.FecharAguarde = true;
                            }
                            if (optInut.Checked)
                            {
                                clsGeralPainel.MensagemAguarde(this, "Aguarde, Processando arquivo Inutilizações NFCe...");
                                // No close of the wait message follows here. In this branch the
                                // reader closes it only when the file has no rows or fails.
                                bool ret = await Task.Run(() => Processar_Arquivo_InutFaltantes(txtPathFile.Text, iFilial, bSerieCaixa));
                            }

                            if (optFaltaLog.Checked)
                            {
                                clsGeralPainel.MensagemAguarde(this, "Aguarde, Processando arquivo chaves NFCe (Faltantes LogCFe)...");
                                // Same reader in missing-log mode: keys with no log row are
                                // written to the _faltantes.txt file, and only those get grid
                                // rows.
                                bool ret = await Task.Run(() => Processar_Arquivo_LoteChaves(txtPathFile.Text, true));
                                clsGeralPainel.FecharAguarde = true;
                            }
                        }
                    }
                    catch (Exception)
                    {
                        // Only a fixed text is logged, without the exception details.
                        clsGeralPainel.FecharAguarde = true;
                        Util.CriarLog("Erro ao processar arquivo de Lote de Chaves NFCe", "FrmPainel", "button6_Click_1");
                    }
                }
                else
                {
                    MessageBox.Show(this, "Atenção, a Senha Linear digitada não é válida!", "WSLinear", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                }
            }
        }

        /// <summary>
        /// Reads one access key per line and takes the first 44 characters of each. It finds the
        /// branch by the key's CNPJ and skips months with a fiscal closing. It queries the monthly
        /// CFe log for the key's number, or the next number in normal mode. It shows grid rows,
        /// writes unmatched keys in missing mode, and sends all matches as one batch. Any failure,
        /// such as a line shorter than 44 characters, is logged and returns false.
        /// </summary>
        private bool Processar_Arquivo_LoteChaves(string ArquivoLoteChaves, bool bFaltaLogCFe=false)
        {
            try
            {
                string csql = "";
                string sTabelaWSLinear = "";
                string AnoMesData = "";
                string cnpj = "";
                int filial = 0;
                int nSerie = 0;
                long num_nfce = 0;
                long nrv = 0;
                long nfce_cont = 0;
                object ret = null;
                object registrosencontrados = null;
                bool bLogCFe = false;
                ListadeChaves processarlist = new ListadeChaves();
                // This runs on a worker thread, so grid changes go through Invoke to the UI
                // thread.
                Invoke(new MethodInvoker(delegate { dtgLoteChaves.Rows.Clear(); }));
                if (File.Exists(ArquivoLoteChaves + "_faltantes.txt")) File.Delete(ArquivoLoteChaves + "_faltantes.txt");
                // The list of unmatched keys is written next to the input with _faltantes.txt
                // appended, e.g. chaves.txt gives chaves.txt_faltantes.txt, and it starts empty on
                // each run.
                StreamWriter f2 = File.CreateText(ArquivoLoteChaves + "_faltantes.txt");
                StreamReader f1 = new StreamReader(ArquivoLoteChaves);
                string custring;
                while ((custring = f1.ReadLine()) != null)
                {
                    custring = custring.Substring(0, 44);
                    // Characters 2-3 of a standard access key are the year and 4-5 the month, so a
                    // March 2024 key gives AnoMesData "2403".
                    AnoMesData = custring.Substring(2, 2) + custring.Substring(4, 2);
                    // Characters 22-24 are the series and 25-33 the document number; 35-42 is the
                    // key's numeric code, used here as rv.
                    nSerie = Convert.ToInt32(custring.Substring(22, 3));
                    num_nfce = Convert.ToInt32(custring.Substring(25, 9));
                    nrv = Convert.ToInt32(custring.Substring(35, 8));
                    // Outside missing-log mode the log is searched for num_nfce + 1, so number
                    // 1500 is matched against log number 1501.
                    nfce_cont = num_nfce + 1;
                    cnpj = custring.Substring(6, 14);
                    bLogCFe = false;
                    // Characters 6-19 are the issuer CNPJ; the branch is the empresa row with that
                    // emp_cgc.
                    filial = Convert.ToInt32(DBHelper.LerNome("empresa", "emp_cgc ='" + cnpj.Replace("'", "''") + "'", "emp_codigo"));
                    // Keys in a month with a fiscal closing for the branch are skipped entirely:
                    // no grid row, no file line, no batch entry.
                    if (!Util.PossuiFechamentoFiscal(filial, Convert.ToDateTime("01/" + custring.Substring(4, 2) + "/20" + custring.Substring(2, 2)))) {
                        // Branch 7 and AnoMesData "2403" give table Log007cfe2403.
                        sTabelaWSLinear = "Log" + filial.ToString("000") + "cfe" + AnoMesData;
                        if (!bFaltaLogCFe)
                            csql = "select * from " + sTabelaWSLinear + " where num_cfe = " + nfce_cont.ToString() + " and serie = " + nSerie.ToString() + " and rv = " + nrv.ToString();
                        else
                            csql = "select * from " + sTabelaWSLinear + " where num_cfe = " + num_nfce.ToString() + " and serie = " + nSerie.ToString() + " and rv = " + nrv.ToString();

                        DataTable dtCFe = BaseModel.ExecutaQueryDT(csql);
                        if (dtCFe != null)
                        {
                            if (dtCFe.Rows.Count > 0)
                            {
                                // Every matching log row becomes a batch item that links the key
                                // from the file to the key found in the log, with till, series,
                                // date and table.
                                foreach (DataRow dr in dtCFe.Rows)
                                {
                                    InfoChavesNFCe itemProcessamento = new InfoChavesNFCe();
                                    itemProcessamento.ChaveNFe_Pend = custring;
                                    itemProcessamento.ChaveNFe_Cont = dr["chv_cfe"].ToString();
                                    itemProcessamento.Filial = filial;
                                    itemProcessamento.Caixa = Convert.ToInt32(dr["Caixa"]);
                                    itemProcessamento.Serie = Convert.ToInt32(dr["Serie"]);
                                    itemProcessamento.Data_MesAno = AnoMesData;
                                    itemProcessamento.Data_Formatada = Convert.ToDateTime(dr["dt_doc"].ToString()).ToString("yyyy-MM-dd");
                                    itemProcessamento.NRV = Convert.ToInt32(dr["RV"]);
                                    itemProcessamento.Num_NFCe_Pend = num_nfce;
                                    itemProcessamento.Num_NFCe_Cont = nfce_cont;
                                    itemProcessamento.TabelaWSLinear = sTabelaWSLinear;
                                    processarlist.Lista.Add(itemProcessamento);
                                    bLogCFe = true;
                                }
                            }
                            else
                            {
                                bLogCFe = false;
                                // In missing-log mode only keys without a log row are written to
                                // the file and added to the grid, marked unchecked.
                                if (bFaltaLogCFe)
                                {
                                    DataGridViewRow linha = new DataGridViewRow();
                                    linha.CreateCells(dtgLoteChaves);
                                    f2.WriteLine(custring);
                                    linha.Cells[dtgLoteChaves.Columns["chavenfe"].Index].Value = custring;
                                    linha.Cells[dtgLoteChaves.Columns["num_nfce"].Index].Value = num_nfce;
                                    linha.Cells[dtgLoteChaves.Columns["nrv"].Index].Value = nrv;
                                    linha.Cells[dtgLoteChaves.Columns["nserie"].Index].Value = nSerie;
                                    linha.Cells[dtgLoteChaves.Columns["nfce_cont"].Index].Value = nfce_cont;
                                    linha.Cells[dtgLoteChaves.Columns["status"].Index].Value = Properties.Resources._unchecked;
                                    Invoke(new MethodInvoker(delegate { dtgLoteChaves.Rows.Add(linha); }));
                                }
                            }
                        }
                        // In normal mode every key in an open month gets a grid row, checked if
                        // the log had a match and unchecked otherwise.
                        if (!bFaltaLogCFe)
                        {
                            DataGridViewRow linha = new DataGridViewRow();
                            linha.CreateCells(dtgLoteChaves);
                            linha.Cells[dtgLoteChaves.Columns["chavenfe"].Index].Value = custring;
                            linha.Cells[dtgLoteChaves.Columns["num_nfce"].Index].Value = num_nfce;
                            linha.Cells[dtgLoteChaves.Columns["nrv"].Index].Value = nrv;
                            linha.Cells[dtgLoteChaves.Columns["nserie"].Index].Value = nSerie;
                            linha.Cells[dtgLoteChaves.Columns["nfce_cont"].Index].Value = nfce_cont;
                            if (bLogCFe) linha.Cells[dtgLoteChaves.Columns["status"].Index].Value = Properties.Resources.checkrx;
                            else linha.Cells[dtgLoteChaves.Columns["status"].Index].Value = Properties.Resources._unchecked;
                            Invoke(new MethodInvoker(delegate { dtgLoteChaves.Rows.Add(linha); }));
                        }
                    }
                }
                f2.Close();
                Invoke(new MethodInvoker(delegate
                {
                    MessageBox.Show(this, "Atenção, o arquivo foi processado!\r\nAgora, as chaves pendentes, com  CONTINGÊNCIAS correspondêntes serão enviadas e processadas no SERVIDOR WSLINEAR.\r\nOs arquivos recriados serão salvos na pasta de arquivos PENDENTES", "Recriar Arquivos PENDENTES FALTANTES", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }));
                // Closes the wait message before the batch is sent, so the send runs with no wait
                // message shown.
                clsGeralPainel.FecharAguarde = true;
                f1.Close();
                // The batch is sent only when at least one key matched; an empty run ends after
                // the message.
                if (processarlist.Lista.Count > 0)
                    clsGeralPainel.EnviarLote_Cahves_Pendente_Faltantes(processarlist, ref ret, ref registrosencontrados);
                return true;
            }
            catch (Exception e)
            {
                Util.CriarLog("Erro ao processar arquivo de Lote de Chaves NFCe", "FrmPainel", "Processar_Arquivo_LoteChaves");
                Util.CriarLog("Erro: " + e.StackTrace, "FrmPainel", "Processar_Arquivo_LoteChaves");
                return false;
            }
        }

        /// <summary>
        /// Reads a ';' separated file with year, series, first and last number, protocol and date
        /// per line. It sends all lines as one batch for the given branch, with the optional date
        /// range from chkRemoverInut. It marks the server run as active and sets
        /// executarRecriarXMLsFaltantes. A line with fewer than six fields or a non-numeric number
        /// range ends processing in the catch block.
        /// </summary>
        private bool Processar_Arquivo_InutFaltantes(string ArquivoLoteChaves, int Filial, bool bSerieCaixa = false)
        {
            try
            {
                string custring;
                object ret = null;
                object registrosencontrados = null;
                string DtIniInut = "";
                string DtFimInut = "";
                // The range is sent as yyyy-MM-dd text only when chkRemoverInut is checked;
                // otherwise both strings go empty.
                if (chkRemoverInut.Checked)
                {
                    DtIniInut = Convert.ToDateTime(dtDataInicioInut.Text).ToString("yyyy-MM-dd");
                    DtFimInut = Convert.ToDateTime(dtDataFinalInut.Text).ToString("yyyy-MM-dd");
                }
                ListadeInut processarlist = new ListadeInut();
                StreamReader f1 = new StreamReader(ArquivoLoteChaves);
                while ((custring = f1.ReadLine()) != null)
                {
                    InfoInutNFCe itemProcessamento = new InfoInutNFCe();
                    string[] arrInfo = custring.Split(';');
                    itemProcessamento.Ano = arrInfo[0];
                    itemProcessamento.Serie = arrInfo[1];
                    // Number ranges are parsed as 64-bit integers; the other fields pass through
                    // as text.
                    itemProcessamento.Num_NFCe_Ini = Convert.ToInt64(arrInfo[2]);
                    itemProcessamento.Num_NFCe_Fim = Convert.ToInt64(arrInfo[3]);
                    itemProcessamento.nProtocolo = arrInfo[4];
                    itemProcessamento.Data_Inut = arrInfo[5];
                    processarlist.Lista.Add(itemProcessamento);
                }
                f1.Close();
                if (processarlist.Lista.Count > 0)
                {
                    // Sets processamento_executado to 2 and clears the count and error before
                    // sending; button6_Click_1 reads this value to detect a run in progress.
                    BaseModel.ExecutaQuery("update wslinear_processamento_dados set processamento_executado = 2, processamento_qtdregistros = 0, processamento_erro = '' where processamento_id = 2");
                    clsGeralPainel.EnviarLote_Inutilizacoes_Faltantes(processarlist, Filial, bSerieCaixa, ref ret, ref registrosencontrados, DtIniInut, DtFimInut);
                    // Lets the next click of the start button in this session ask before starting
                    // over.
                    executarRecriarXMLsFaltantes = true;
                    Invoke(new MethodInvoker(delegate
                    {
                        MessageBox.Show(this, "Atenção, o arquivo foi processado!\r\nAgora, as informações das inutilizações correspondêntes serão enviadas e processadas no SERVIDOR WSLINEAR.\r\nOs arquivos recriados serão salvos na pasta de arquivos RECRIADOS do Servidor.", "Recriar Arquivos INUTILIZADOS FALTANTES", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }));
                }
                else
                {
                    // A file with no lines reaches this branch, and the wait message is closed
                    // here.
                    Invoke(new MethodInvoker(delegate
                    {
                        MessageBox.Show(this, "Atenção, o arquivo foi processado, porém não foram encontradas informações para execução.", "Recriar Arquivos INUTILIZADOS FALTANTES", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }));
                    clsGeralPainel.FecharAguarde = true;
                }
                // Returns true once the file was read, whether or not a batch was sent.
                return true;
            }
            catch (Exception e)
            {
                // Logs the stack trace separately from the fixed message, and shows the exception
                // text to the user.
                Util.CriarLog("Erro ao processar arquivo CSV", "FrmPainel", "Processar_Arquivo_InutFaltantes");
                Util.CriarLog("Erro: " + e.StackTrace, "FrmPainel", "Processar_Arquivo_InutFaltantes");
                MessageBox.Show("Erro ao processar arquivo CSV: " + e.Message);
                clsGeralPainel.FecharAguarde = true;
                return false;
            }
        }
    }
}
