/*
 * Static helpers for the WSLinear panel: they open the panel and small dialogs, end the service
 * processes, export one note's XML, build the SQL text for the XML export grid, query the service
 * for logs and status, and check the configured folders. ExportaXMLCaminho first tries
 * WSExportarArquivosXML and, when that fails, rebuilds the file with RecriarArquivoXML. After a
 * successful export it copies the static strPathFile field to the caller. LogsWSLinear and
 * TesteWSLinear each fill a request dictionary and pass it to processarConsutlasSG, then read one
 * member of the returned object dynamically. The remaining methods are independent, and callers
 * need no set order.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using System.Xml.Serialization;
using CydeRo.Forms;
using EvneNex;
using EvneNex.DB;
using EvneNex.Entities.Vendas;
using EvneNex.Model;

namespace CydeRo.Model
{
    public partial class clsGeralPainel
    {
        public int iRetTr = 0;
        public object objTrRetorno = null;
        public bool bWSLive;
        public bool bContPend_Exec = false;
        public Thread trWS;
        private int iCont;
        public static bool HabilitaTimer;
        public static FrmAguarde FrmWait;
        public static bool FecharAguarde;
        /// <summary>
        /// Shared path slot. ExportaXMLCaminho copies it into its StrPathFile ref parameter
        /// whenever WSExportarArquivosXML reports success, so the caller receives whatever value it
        /// holds at that moment.
        /// </summary>
        public static string strPathFile;
        public static System.Timers.Timer timerVerificaAPI;
        public static int iContEnvio = 0;
        public static DateTime Cont_TempororizadorContingencia;
        public static string Cont_PDVTempororizadorContingencia;
        public static bool Cont_Forcar_Temporario;
        public static OptionsWarning clickWarnning;

        /// <summary>
        /// Creates the panel form with a null constructor argument and shows it modelessly, so this
        /// returns right after the window appears.
        /// </summary>
        public static void ExibirPainel()
        {
            FrmPainel frmPainelWS = new FrmPainel(null);
            frmPainelWS.Show();
        }

        /// <summary>
        /// Exibe mensagens genericas em forma de grid, podendo passar uma fonte de dados no padrão WSRow
        /// </summary>
        /// <param name="TituloMsg"></param>
        /// <param name="tipo_grid"></param>
        /// <param name="FonteDados"></param>
        public static void MsgBoxGrid(string TituloMsg, Tipo_Mensagem_Grid tipo_grid, dynamic FonteDados)
        {
            try
            {
                FrmMsgGrid FrmGrid = new FrmMsgGrid();

                // Only an exact empty string gets the default caption; a null title is passed
                // through to the form unchanged.
                if (TituloMsg == "")
                    TituloMsg = "Painel WSLinear";

                FrmGrid.Text = TituloMsg;

                // The grid columns and rows must be built before ShowDialog, because ShowDialog
                // blocks until the user closes the window.
                Montar_Grid_Msg(tipo_grid, ref FrmGrid.dtgmsg, FonteDados);

                FrmGrid.ShowDialog();
            }
            catch (Exception)
            {
                // A bare throw rethrows with the original stack trace, so grid-building errors
                // reach the caller as if there were no try block.
                throw;
            }
        }

        /// <summary>
        /// Fills the given grid from FonteDados according to tipo. Only ErrorXML is handled; any
        /// other value leaves the grid with its columns cleared and nothing added.
        /// </summary>
        private static void Montar_Grid_Msg(Tipo_Mensagem_Grid tipo, ref DataGridView dt, dynamic FonteDados)
        {
            try
            {
                // Clearing first keeps repeated calls on the same grid from stacking duplicate
                // columns.
                dt.Columns.Clear();

                switch (tipo)
                {
                    case Tipo_Mensagem_Grid.ErrorXML:
                        dt.Columns.Add("NFCe", "NFCe");
                        dt.Columns.Add("Caixa", "Caixa");                        
                        dt.Columns.Add("data", "Data");
                        dt.Columns.Add("Filial", "Filial");
                        dt.Columns.Add("chave", "Chave NFCe");

                        // Widths are set by position in the order the columns were added: 1 is
                        // Caixa, 3 is Filial and 4 is the access key.
                        dt.Columns[1].Width = 70;
                        dt.Columns[3].Width = 70;
                        dt.Columns[4].Width = 450;
                        
                        // FonteDados is dynamic, so any enumerable works. Each element is cast to
                        // WSRow, and an element of another type throws InvalidCastException, which
                        // goes to the caller.
                        foreach (var x in FonteDados)
                        {
                            WSRow wsrow = (WSRow)x;                            

                            DataGridViewRow RowsDT = new DataGridViewRow();

                            // CreateCells builds one cell per current grid column, so indexing by
                            // a column's Index lines up with the columns added above.
                            RowsDT.CreateCells(dt);

                            // The numbers are zero-padded: an lNumNFCe of 1234 shows as 000001234,
                            // and an nCaixa of 7 shows as 007.
                            RowsDT.Cells[dt.Columns["NFCe"].Index].Value = ($"{wsrow.lNumNFCe:D9}");
                            RowsDT.Cells[dt.Columns["Caixa"].Index].Value = ($"{wsrow.nCaixa:D3}");
                            // strDataRec is parsed with Convert.ToDateTime under the current
                            // culture and then redisplayed as day/month/year; text that cannot be
                            // parsed throws.
                            RowsDT.Cells[dt.Columns["data"].Index].Value = (Convert.ToDateTime(wsrow.strDataRec).ToString("dd/MM/yyyy"));
                            RowsDT.Cells[dt.Columns["filial"].Index].Value = ($"{wsrow.nLojaNFCe:D3}");
                            RowsDT.Cells[dt.Columns["chave"].Index].Value = (wsrow.StrChaveNFe);

                            dt.Rows.Add(RowsDT);

                            RowsDT.Dispose();
                        }
                        break;
                    default:
                        break;
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Builds a small modal dialog in code. A Tipo of 0 gives OK/Cancel with a text box, and a
        /// Tipo of 1 gives Sim/Não with the text box hidden. Pwd masks the typed text with
        /// asterisks.
        /// </summary>
        public static DialogResult InputBox(string title, string promptText, ref string value, bool Pwd = false, int Tipo = 0)
        {     
            Form form = new Form();
            Label label = new Label();
            TextBox textBox = new TextBox();
            Button buttonOk = new Button();
            Button buttonCancel = new Button();

            if (Pwd)
                textBox.PasswordChar = '*';

            form.Text = title;
            label.Text = promptText;
            textBox.Text = value;

            if (Tipo == 0)
            {
                buttonOk.Text = "OK";
                buttonCancel.Text = "Cancelar";
                buttonOk.DialogResult = DialogResult.OK;
                buttonCancel.DialogResult = DialogResult.Cancel;
            }
            else if (Tipo == 1)
            {
                buttonOk.Text = "Sim";
                buttonCancel.Text = "Não";
                buttonOk.DialogResult = DialogResult.Yes;
                buttonCancel.DialogResult = DialogResult.No;
                textBox.Visible = false;
            }
            

            label.SetBounds(9, 20, 372, 13);
            textBox.SetBounds(12, 36, 372, 20);
            buttonOk.SetBounds(228, 72, 75, 23);
            buttonCancel.SetBounds(309, 72, 75, 23);

            label.AutoSize = true;
            textBox.Anchor = textBox.Anchor | AnchorStyles.Right;
            buttonOk.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            buttonCancel.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;

            form.ClientSize = new Size(396, 107);
            form.Controls.AddRange(new Control[] { label, textBox, buttonOk, buttonCancel });
            // The width is widened to fit the auto-sized label but never goes below 300. For
            // example, a label whose right edge is at 420 gives a client width of 430.
            form.ClientSize = new Size(Math.Max(300, label.Right + 10), form.ClientSize.Height);
            form.FormBorderStyle = FormBorderStyle.FixedDialog;
            form.StartPosition = FormStartPosition.CenterScreen;
            form.MinimizeBox = false;
            form.MaximizeBox = false;
            // The Enter and Esc keys trigger the OK and Cancel buttons, so the dialog returns
            // their DialogResult values.
            form.AcceptButton = buttonOk;
            form.CancelButton = buttonCancel;

            DialogResult dialogResult = form.ShowDialog();                       
            // value is written back whatever the result, so Cancel also returns the edited text.
            // For Tipo 1 the hidden box still holds the text passed in, so value comes back
            // unchanged.
            value = textBox.Text;
            return dialogResult;
        }

        /// <summary>
        /// Encerra o processo do painel e, opcionalmente, o processo WSlinearSH
        /// </summary>
        public static void EncerrarPainel(bool EncerrarSH = false)
        {
            // Each name is looked up separately, and only the first process found for a name is
            // killed; any further instances with the same name keep running.
            Process[] processlist;            

            if(EncerrarSH)
            {
                processlist = Process.GetProcessesByName("WSlinearSH");
                if (processlist.Length > 0)
                    processlist[0].Kill();
            }

            processlist = Process.GetProcessesByName("WSlinear");

            if (processlist.Length > 0)
                processlist[0].Kill();
        }

        /// <summary>
        /// Exports one row's XML into PathExportacao and returns true when a file was produced.
        /// Rows whose Status_arq is outside 1, 2, 3, 4, 5, 9 and 10 return false and are not added
        /// to dtgRowsInvalidas.
        /// </summary>
        public static bool ExportaXMLCaminho(WSRow wsrow,  string PathExportacao,  bool ExportanumeroCaixa, ref List<WSRow> dtgRowsInvalidas, ref string StrPathFile, bool ApenasXMLCancelado = false)
        {
            // The optional suffix is the raw box number with a leading dot, with no padding: an
            // nCaixa of 3 gives ".3".
            string caixa = ExportanumeroCaixa ? "." + wsrow.nCaixa.ToString() : "";

            if (wsrow.Status_arq == 2 || wsrow.Status_arq == 1 || wsrow.Status_arq == 3 || wsrow.Status_arq == 4 || wsrow.Status_arq == 9 || wsrow.Status_arq == 5 || wsrow.Status_arq == 10)
            {
                // For these statuses the service export is tried first, using a one-item list. If
                // it fails, CFe rows simply return false, while other models are rebuilt from the
                // database.
                if (wsrow.Status_arq == 2 || wsrow.Status_arq == 1 || wsrow.Status_arq == 3 || wsrow.Status_arq == 4 || wsrow.Status_arq == 10)
                {
                    List<WSRow> list = new List<WSRow>();
                    list.Add(wsrow);

                        if (!(WSExportarArquivosXML(list, PathExportacao, ExportanumeroCaixa, ApenasXMLCancelado)))//Se não exportar XML do wslinear eu busco direto DB
                        {
                            if (wsrow.modelo == (int)CodigoModelo.CFe)
                            {
                                return false;
                            }
                            else
                            {
                                try
                                {
                                    RecriarArquivoXML(wsrow, caixa, PathExportacao, ref StrPathFile, true);
                                    return true;
                                }
                                catch (Exception)
                                {
                                    // Only rebuild failures are recorded as invalid rows. A CFe
                                    // row that failed the service export returns false without
                                    // being recorded.
                                    dtgRowsInvalidas.Add(wsrow);
                                    return false;
                                }
                            }                            
                        }
                        else
                        {
                            StrPathFile = strPathFile;
                            return true;
                        }                                                                                                                    
                    }
                
                // Statuses 9 and 5 skip the service export and go straight to the database
                // rebuild, with the same CFe rule and the same error recording as above.
                if (wsrow.Status_arq == 9 || wsrow.Status_arq == 5)
                {
                    if (wsrow.modelo == (int)CodigoModelo.CFe)
                    {
                        return false;
                    }
                    else
                    {
                        try
                        {
                            RecriarArquivoXML(wsrow, caixa, PathExportacao, ref StrPathFile, true);
                            return true;
                        }
                        catch (Exception)
                        {
                            dtgRowsInvalidas.Add(wsrow);
                            return false;
                        }
                    }                   
                }
                return false;
            }
            return false;
        }


        /// <summary>
        /// Permite personalizar a consulta que busca tudo que deve conter dentro do XML
        /// </summary>
        /// <param name="filial"></param>
        /// <param name="dataInicial"></param>
        /// <param name="dataFinal"></param>
        /// <param name="_tipoExportacao"></param>
        /// <returns></returns>
        public static string LoadQueryGridExportationXML(int filial, DateTime dataInicial, DateTime dataFinal, Model.ExportacaoXML.TipoExportacaoXMLEnum _tipoExportacao, int serie = 0, long numIni = 0, long numFin = 0)
        {
            try
            {
                wsLinear_arqs arqDB = new wsLinear_arqs();


                // The table is chosen from dataInicial alone, using two-digit month then two-digit
                // year: a month of 03 and a year ending in 24 gives wslinear0324_arqs. Rows dated
                // in dataFinal's month are only found if they are stored in that table.
                string tb_nota = "wslinear" + dataInicial.ToString("MMyy") + "_arqs";

                // This condition is applied to the outer derived table t, so it filters both
                // branches of the union alike.
                string wsCondition = "t.expdata between '" + Util.FormataData(dataInicial, 0) + "' and '" + Util.FormataData(dataFinal, 0) + "' ";


                // A filial of -1 or below applies no store filter, and a serie of 0 applies no
                // series filter.
                if (filial > -1)
                    wsCondition += string.Format(" and t.expfilial = {0}", filial);

                if (serie > 0)
                    wsCondition += string.Format(" and t.expserie = {0} ", serie);

                if (numIni > 0 || numFin > 0)
                {
                    // A single given bound is copied to the other: numIni 0 and numFin 50 become
                    // 50 and 50, which matches only ranges that contain 50.
                    if (!(numIni > 0)) numIni = numFin; else if (!(numFin > 0)) numFin = numIni;
                    // These three tests form an overlap check. A stored range matches if it
                    // contains either bound or lies wholly inside them. With bounds 10 to 20, a
                    // stored range of 15 to 30 matches through the second test.
                    wsCondition += string.Format(" AND ({0} BETWEEN expnfceinicial AND expnfcefinal", numIni);
                    wsCondition += string.Format (" OR {0} BETWEEN expnfceinicial AND expnfcefinal", numFin);
                    wsCondition += string.Format(" OR (expnfceinicial >= {0} AND expnfcefinal <= {1}))", numIni, numFin);
                }

                // CriarTabelaWsLinear is called with dataInicial before the text is returned, so
                // it runs even if the caller never executes the query.
                arqDB.CriarTabelaWsLinear(dataInicial);

                string WsQueryBaseGrid = "select t.expdata, t.expfilial, t.expserie, t.expcaixa, t.expnrv,t.exptipo, t.expnfceinicial, t.expnfcefinal, t.expmodelo, t.expprotocolo, t.expchave, t.exptipodados, t.exptipoarq, t.expcstat, t.expid, t.expid, t.expprotocoloaut, t.expstatusged from (";

                WsQueryBaseGrid += "select ws.data as expdata, ws.loja as expfilial, ws.serie as expserie, ws.caixa as expcaixa, ws.rv as expnrv, ws.status_arq as exptipo";
                // For status 2 the protocol column takes the cancellation protocol, and for every
                // other status it takes the transmission protocol.
                WsQueryBaseGrid += ", ws.num_nfce as expnfceinicial, ws.num_nfce as expnfcefinal, ws.cod_mod as expmodelo, if(ws.status_arq = 2, ws.wsnprot_canc, ws.wsnprot_trans) as expprotocolo, ws.chavenfe as expchave, 1 as exptipodados";
                WsQueryBaseGrid += ", ws.tipo_arq as exptipoarq, ws.wscstat as expcstat, ws.id as expid, coalesce(ws.wsnprot_trans,'') as expprotocoloaut, 0 as expstatusged";
                WsQueryBaseGrid += " from " + tb_nota + " ws where ws.status_arq ";

                // The export type only narrows the first branch. The inutilization branch below is
                // included for any type.
                if (_tipoExportacao == Model.ExportacaoXML.TipoExportacaoXMLEnum.Todos)
                    WsQueryBaseGrid += "in (1,2,4,5,6,10)";
                else if (_tipoExportacao == Model.ExportacaoXML.TipoExportacaoXMLEnum.Inutilizacao)
                    WsQueryBaseGrid += "= 4";
                                                
                WsQueryBaseGrid += " union all";

                //INUTILIZACAO               
                WsQueryBaseGrid += " select inut.data as expdata, inut.filial as expfilial, inut.serie as expserie, inut.caixa as expcaixa, 0 as expnrv, 11 as exptipo";
                // Fixed values tag these rows: exptipo 11, model 65 and exptipodados 2, while the
                // first branch uses 1 for exptipodados.
                WsQueryBaseGrid += ", inut.numini as expnfceinicial, inut.numfim as expnfcefinal, 65 as expmodelo,inut.nprot as expprotocolo, '' as expchave, 2 as exptipodados";
                WsQueryBaseGrid += ", 0 as exptipoarq, 0 as expcstat, inut.id as expid, coalesce(inut.nProt,'') as expprotocoloaut,  inut.statusged as expstatusged";
                // Only inutilization records that have a protocol or stored XML are listed.
                WsQueryBaseGrid += " from wslinear_fxinut inut where (inut.nProt != '' or inut.xmlnfce_inut !='')";

                WsQueryBaseGrid += " ) as t  where " + wsCondition;

                                
                WsQueryBaseGrid += " order by t.expdata, t.expfilial, t.expserie, t.expcaixa, t.expnfceinicial";

                return WsQueryBaseGrid;
            }
            catch (Exception ex)
            {
                // The error is logged with its stack trace and then rethrown, so the caller still
                // sees the failure.
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "clsGeralPainel", "LoadQueryGridExportationXML", false, true, false, false);
                throw;
            }
        }

        /// <summary>
        /// Retorna os logs do WSLinear
        /// </summary>
        /// <returns></returns>
        public static string LogsWSLinear()
        {
            try
            {
                // The request uses fixed store and box values, and the reply arrives in
                // objRetorno. Its Log member is read dynamically, so a null reply or a missing
                // member throws and ends in the empty-string return.
                object objRetorno = null;
                object roRetorno = null;
                Dictionary<string, string> rodic = new Dictionary<string, string>();
                rodic.Add("Caixa", "000");
                rodic.Add("Loja", "000");
                rodic.Add("TipoArquivo", "WS_LOGS");
                rodic.Add("IpCaixa", ".0.0.0.0");
                rodic.Add("ParametroConsulta", "");

                processarConsutlasSG(rodic, ref objRetorno, ref roRetorno, "ConsultasSG", "");

                return ((dynamic)objRetorno).Log;
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// Testa o status operacional do WSLinear
        /// </summary>
        public static bool TesteWSLinear(ref string RetornoWS)
        {
            try
            {
                // Same request shape as LogsWSLinear, but with the operational-status type and an
                // empty dataContigenciaAuto entry.
                object oComandosSinc = null;
                object objRetorno = null;

                Dictionary<string, string> dicWsSinc = new Dictionary<string, string>();
                dicWsSinc.Add("Caixa", "000");
                dicWsSinc.Add("Loja", "000");
                dicWsSinc.Add("TipoArquivo", "WS_STATUSOPERACIONAL");
                dicWsSinc.Add("IpCaixa", ".0.0.0.0");
                dicWsSinc.Add("ParametroConsulta", "");
                dicWsSinc.Add("dataContigenciaAuto", "");
                
                Util.CriarLog("Verificar Status Operacional WSLinear", "", "", false, false, false, false);

                processarConsutlasSG(dicWsSinc, ref oComandosSinc, ref objRetorno, "ConsultasSG", "");

                // A true result only means the call and the read of the status member succeeded;
                // the status value itself is passed back as text and not checked here.
                RetornoWS = "RetornoWS: " + ((dynamic)oComandosSinc).status;

                return true;

            }
            catch (Exception)
            {
                // On any exception RetornoWS keeps whatever value the caller passed in.
                return false;
            }
        }

        /// <summary>
        /// Confere os caminhos do WSLinear para verificar se estão válidos no caso de seu uso de API
        /// </summary>
        /// <param name="strRetorno"></param>
        /// <param name="painel"></param>
        /// <returns></returns>
        public static bool ValidaCaminhosConfiguracaoWS(ref string strRetorno, FrmPainel painel)
        {           
            // The folders are checked only for API panels; for other panels the method goes
            // straight to "OK" and true.
            if (painel.bPainelAPI)
            {
                // The @tipo placeholder is filled with the name of the first folder whose path
                // getter throws. Those getters are called only for their exceptions, and the paths
                // they return are discarded.
                strRetorno = "Caminho da pasta @tipo está inválido, realize a correção para um diretório válido";

                //Caminho Contingência
                try
                {
                    var pathCONT = EvneNex.Util.GetPathPastaCONT();
                }
                catch
                {
                    strRetorno = strRetorno.Replace("@tipo", $"CONTINGÊNCIA");
                    return false;
                }

                //Caminho Pendências
                try
                {
                    var pathBK = EvneNex.Util.GetPathPastaPEND();
                }
                catch
                {
                    strRetorno = strRetorno.Replace("@tipo", $"PENDENTES");
                    return false;
                }

                //Caminho RX das lojas
                var arrEmpresas = EvneNex.DB.DBHelper.LerNome("empresa", "emp_ativa = 1", "group_concat(CONVERT(emp_codigo, CHAR(8)))").Split(',').ToList();
                // The active store codes arrive as one comma-joined string and are split here. If
                // that string is empty, the split yields one empty item, and int.Parse throws a
                // FormatException that this method does not catch.
                foreach (string sEmp in arrEmpresas)
                {
                    int Emp = int.Parse(sEmp);
                    try
                    {
                        var pathRX = EvneNex.Util.GetPathPastaRX(Emp);
                    }
                    catch
                    {
                        // The store code is padded to two digits in the message: store 5 is
                        // reported as "RX LJ05".
                        strRetorno = strRetorno.Replace("@tipo", $"RX LJ{Emp.ToString("00")}");
                        return false;
                    }
                }
            }
            // Reached only when no check failed, so this success text replaces the earlier
            // template.
            strRetorno = "OK";
            return true;
        }

    }
}
