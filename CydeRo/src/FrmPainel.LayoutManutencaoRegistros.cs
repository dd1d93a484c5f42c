/*
 * Builds the record-maintenance page of FrmPainel in code. Three radio buttons pick a processing
 * type. A scrollable panel holds the filter, search, monitoring and option group boxes, and a
 * read-only grid sits below it. InitializeRecordMaintenanceTab only sets properties, nests
 * controls and attaches event handlers. Every control it touches is a field of the partial class
 * and must already be constructed, or the first property set or Controls.Add on a null field
 * throws. Three option boxes share one slot, and Visible flags plus add order decide which one
 * shows first.
 */
using System;
using System.ComponentModel;
using System.Text;
using System.Timers;
using System.Windows.Forms;
using RenveLio;
using System.Drawing;
using System.Data;
using System.Collections.Generic;
using System.Xml.Linq;
using Newtonsoft.Json;
using System.Data.SqlClient;
using RemoteViewing.Windows.Forms;
using Microsoft.VisualBasic;
using System.Security.Policy;
using System.Runtime.InteropServices.ComTypes;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
#pragma warning disable IDE0060, CS0169
using System.Net.Http;
using Color = System.Drawing.Color;
using Form = System.Windows.Forms.Form;
using ProgressBar = System.Windows.Forms.ProgressBar;


namespace CydeRo
{
    public partial class FrmPainel : Form
    {

        /// <summary>
        /// Makes no decisions and reads no data, so its result is simply the control tree and its
        /// initial state. Each handler is attached with +=, so a second call would attach every
        /// handler again. Each CheckedChanged, Click or KeyPress would then run its method twice
        /// per event. Every handler name used below must exist as a method of the partial class
        /// with the matching delegate signature, or the file will not compile.
        /// </summary>
        void InitializeRecordMaintenanceTab()
        {
            // The resource manager is bound to the FrmPainel type and looks entries up by key in
            // that form's resource set. The keys used below must exist there:
            // "chkProcDataIncorreta.ToolTip", "chkProcRVSemNFCe.ToolTip",
            // "chkProcContFalt.ToolTip", "label62.Text" and the three "…Image" keys. GetString and
            // GetObject return null for a missing key. The Image cast of a null then yields a
            // control with no picture rather than an exception.
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmPainel));
            // These two local styles are filled in further down. dataGridViewCellStyle3 becomes
            // the grid's DefaultCellStyle, with colours, font, alignment and wrap.
            // dataGridViewCellStyle4 becomes RowsDefaultCellStyle and sets only a font. They are
            // separate objects, so changing one later does not affect the other.
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle4 = new System.Windows.Forms.DataGridViewCellStyle();
            // A TabControl shows its pages in collection order, so these three Add calls fix the
            // tab order left to right: tbXMLFaltante, then tbProcessamentos, then
            // tbImportacaoColetor. SelectedIndex = 0 below then opens on tbXMLFaltante. Reordering
            // these lines changes both which tab comes first and which one is selected at start.
            this.tbUtil.Controls.Add(this.tbXMLFaltante);
            this.tbUtil.Controls.Add(this.tbProcessamentos);
            this.tbUtil.Controls.Add(this.tbImportacaoColetor);
            this.tbUtil.Location = new System.Drawing.Point(3, 3);
            this.tbUtil.Name = "tbUtil";
            this.tbUtil.SelectedIndex = 0;
            // With ShowToolTips on, hovering a tab header shows the ToolTipText of the matching
            // page. The header itself carries no tooltip text.
            this.tbUtil.ShowToolTips = true;
            this.tbUtil.Size = new System.Drawing.Size(1174, 670);
            this.tbUtil.TabIndex = 6;
            // chkProcDivergencia is used as a container despite its prefix: it receives two group
            // boxes and a caption, "Manutenção de Registros", which appears as the page title. Its
            // bounds fit inside tbUtil. The page starts at (4,22) and is 1166 by 644, so it ends
            // at 1170 by 666, inside the 1174 by 670 of tbUtil.
            this.chkProcDivergencia.Controls.Add(this.groupBox10);
            this.chkProcDivergencia.Controls.Add(this.groupBox6);
            this.chkProcDivergencia.Location = new System.Drawing.Point(4, 22);
            this.chkProcDivergencia.Name = "chkProcDivergencia";
            this.chkProcDivergencia.Size = new System.Drawing.Size(1166, 644);
            this.chkProcDivergencia.TabIndex = 3;
            this.chkProcDivergencia.Text = "Manutenção de Registros";
            this.chkProcDivergencia.UseVisualStyleBackColor = true;
            // 
            // groupBox10
            // 
            this.groupBox10.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            // The three radio buttons share groupBox10 as their parent, and that is what makes
            // them mutually exclusive. Checking one automatically unchecks whichever was checked
            // before. Each switch therefore raises CheckedChanged twice: once on the button losing
            // the check and once on the button gaining it. A handler has to look at Checked to
            // tell which case it is in.
            this.groupBox10.Controls.Add(this.rbSalvarLogsPdv);
            this.groupBox10.Controls.Add(this.rbRecArquivos);
            this.groupBox10.Controls.Add(this.rbProcRegistros);
            // The anchor set just above ties groupBox10 to the top, left and right edges. It
            // widens with the page while keeping its 49 px height. It spans y 0 to 49 and holds
            // only the three processing-type radio buttons.
            this.groupBox10.Location = new System.Drawing.Point(3, 0);
            this.groupBox10.Name = "groupBox10";
            this.groupBox10.Size = new System.Drawing.Size(1160, 49);
            this.groupBox10.TabIndex = 2;
            this.groupBox10.TabStop = false;
            this.groupBox10.Text = "Tipo de Processamento";
            // 
            // rbSalvarLogsPdv
            // 
            this.rbSalvarLogsPdv.AutoSize = true;
            // Left to right, the buttons sit at x = 9, 187 and 358 with TabIndex 0, 1 and 2.
            // Keyboard order therefore matches screen order: Processamento de Registros, then
            // Recriar Arquivos, then Salvar Logs.
            this.rbSalvarLogsPdv.Location = new System.Drawing.Point(358, 19);
            this.rbSalvarLogsPdv.Name = "rbSalvarLogsPdv";
            this.rbSalvarLogsPdv.Size = new System.Drawing.Size(135, 17);
            this.rbSalvarLogsPdv.TabIndex = 2;
            this.rbSalvarLogsPdv.Text = "Salvar Logs ZenbeZo";
            this.rbSalvarLogsPdv.UseVisualStyleBackColor = true;
            // Each radio button has its own handler, but the names do not follow the control
            // names. rbRecArquivos calls rbTipoProc2_CheckedChanged and rbProcRegistros calls
            // rbTipoProc_CheckedChanged. Search by handler name, not by control name, when tracing
            // what a mode switch does.
            this.rbSalvarLogsPdv.CheckedChanged += new System.EventHandler(this.rbSalvarLogsPdv_CheckedChanged);
            // 
            // rbRecArquivos
            // 
            this.rbRecArquivos.AutoSize = true;
            this.rbRecArquivos.Location = new System.Drawing.Point(187, 19);
            this.rbRecArquivos.Name = "rbRecArquivos";
            this.rbRecArquivos.Size = new System.Drawing.Size(157, 17);
            this.rbRecArquivos.TabIndex = 1;
            this.rbRecArquivos.Text = "Recriar Arquivos ZenbeZo";
            this.rbRecArquivos.UseVisualStyleBackColor = true;
            this.rbRecArquivos.CheckedChanged += new System.EventHandler(this.rbTipoProc2_CheckedChanged);
            // 
            // rbProcRegistros
            // 
            this.rbProcRegistros.AutoSize = true;
            // rbProcRegistros starts checked, so record processing is the default mode. That
            // matches the panel below, where gbProcRegistros is the option box drawn in front when
            // the form first appears.
            this.rbProcRegistros.Checked = true;
            this.rbProcRegistros.Location = new System.Drawing.Point(9, 19);
            this.rbProcRegistros.Name = "rbProcRegistros";
            this.rbProcRegistros.Size = new System.Drawing.Size(160, 17);
            this.rbProcRegistros.TabIndex = 0;
            this.rbProcRegistros.TabStop = true;
            this.rbProcRegistros.Text = "Processamento de Registros";
            this.rbProcRegistros.UseVisualStyleBackColor = true;
            this.rbProcRegistros.CheckedChanged += new System.EventHandler(this.rbTipoProc_CheckedChanged);
            // 
            // groupBox6
            // 
            this.groupBox6.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            // groupBox6 starts at y = 36, while groupBox10 reaches down to y = 49, so the two
            // overlap in a 13 px band. groupBox10 was added to the page first and therefore sits
            // in front within that band. Inside groupBox6, panelProc comes first, then label41,
            // then grdProc. The first control added is the front-most in z-order.
            this.groupBox6.Controls.Add(this.panelProc);
            this.groupBox6.Controls.Add(this.label41);
            this.groupBox6.Controls.Add(this.grdProc);
            this.groupBox6.Location = new System.Drawing.Point(3, 36);
            this.groupBox6.Name = "groupBox6";
            this.groupBox6.Size = new System.Drawing.Size(1160, 605);
            this.groupBox6.TabIndex = 1;
            // No Text is set on groupBox6, so it draws a frame without a caption. Its anchor on
            // all four sides, set just above, lets it grow in both directions with the page.
            this.groupBox6.TabStop = false;
            //
            // panelProc
            //
            this.panelProc.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            // AutoScroll adds scroll bars when the panel is narrower than its content. The
            // right-most child, groupBox8, ends at 786 + 365 = 1151. The panel is anchored top,
            // left and right but not bottom, so it keeps its 266 px height and only stretches
            // sideways.
            this.panelProc.AutoScroll = true;
            // Add order sets z-order, front to back: gbProcRegistros, gbSalvarLogs, gbPesquisa,
            // groupBox8, gbFiltros, btnProcProcessar, chkProcAtu, gbRecriarArquivos. The three
            // option boxes sit at (360,5), (362,5) and (358,4) and are all 418 by 227, so they
            // share one slot. gbRecriarArquivos starts hidden. Of the two visible boxes,
            // gbProcRegistros is in front. Showing another box means changing Visible or bringing
            // it to the front.
            this.panelProc.Controls.Add(this.gbProcRegistros);
            this.panelProc.Controls.Add(this.gbSalvarLogs);
            this.panelProc.Controls.Add(this.gbPesquisa);
            this.panelProc.Controls.Add(this.groupBox8);
            this.panelProc.Controls.Add(this.gbFiltros);
            this.panelProc.Controls.Add(this.btnProcProcessar);
            this.panelProc.Controls.Add(this.chkProcAtu);
            this.panelProc.Controls.Add(this.gbRecriarArquivos);
            // The panel runs from y = 11 to 11 + 266 = 277 inside groupBox6. The grid starts at y
            // = 283, leaving a 6 px gap between the controls above and the result rows.
            this.panelProc.Location = new System.Drawing.Point(0, 11);
            this.panelProc.Name = "panelProc";
            this.panelProc.Size = new System.Drawing.Size(1160, 266);
            this.panelProc.TabIndex = 64;
            //
            // gbProcRegistros
            // 
            this.gbProcRegistros.Controls.Add(this.chkProcCont539NaoRemovido);
            // The group holds sixteen check boxes whose captions are numbered 1 to 16. The left
            // column at x = 15 holds items 1 to 8 and the right column at x = 201 holds items 9 to
            // 16. Add order differs from caption order, but for non-overlapping boxes that only
            // affects z-order, not what the user sees.
            this.gbProcRegistros.Controls.Add(this.chkProcXMLEfetivoRVCancelado);
            this.gbProcRegistros.Controls.Add(this.chkProcXMLCancRVEfetivo);
            this.gbProcRegistros.Controls.Add(this.chkProcDataIncorreta);
            this.gbProcRegistros.Controls.Add(this.chkProcDuplicidade);
            this.gbProcRegistros.Controls.Add(this.chkProcRVSemNFCe);
            this.gbProcRegistros.Controls.Add(this.chkProcDivXMLEmpresa);
            this.gbProcRegistros.Controls.Add(this.chkProcStatusRej);
            this.gbProcRegistros.Controls.Add(this.chkProcChaveDup);
            this.gbProcRegistros.Controls.Add(this.chkProcContFalt);
            this.gbProcRegistros.Controls.Add(this.chkProcPendTrans);
            this.gbProcRegistros.Controls.Add(this.chkProcContTrans);
            this.gbProcRegistros.Controls.Add(this.chkProcDivValor);
            this.gbProcRegistros.Controls.Add(this.chkProcFaltLogCFe);
            this.gbProcRegistros.Controls.Add(this.chkProcFaltWSArqs);
            this.gbProcRegistros.Controls.Add(this.chkProcDivStatus);
            // Every check box in this group also sets the same font explicitly. They therefore no
            // longer inherit it from gbProcRegistros. Changing only the group's Font later would
            // not restyle its children.
            this.gbProcRegistros.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.gbProcRegistros.Location = new System.Drawing.Point(360, 5);
            this.gbProcRegistros.Name = "gbProcRegistros";
            // This is the same 418 by 227 size as gbSalvarLogs and gbRecriarArquivos, so whichever
            // of the three is in front fully covers the slot.
            this.gbProcRegistros.Size = new System.Drawing.Size(418, 227);
            this.gbProcRegistros.TabIndex = 39;
            this.gbProcRegistros.TabStop = false;
            this.gbProcRegistros.Text = "Processamentos";
            // 
            // chkProcCont539NaoRemovido
            // 
            this.chkProcCont539NaoRemovido.AutoSize = true;
            this.chkProcCont539NaoRemovido.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            // The right column steps about 21 px per row: y = 22, 43, 64, 85, 106, 127, 148 and
            // 170. Item 16 sits at y = 170 and, at 17 px tall, ends at 187, well inside the 227 px
            // group.
            this.chkProcCont539NaoRemovido.Location = new System.Drawing.Point(201, 170);
            this.chkProcCont539NaoRemovido.Name = "chkProcCont539NaoRemovido";
            this.chkProcCont539NaoRemovido.Size = new System.Drawing.Size(191, 17);
            this.chkProcCont539NaoRemovido.TabIndex = 50;
            this.chkProcCont539NaoRemovido.Text = "16. Contingencia539 não removido";
            this.tp.SetToolTip(this.chkProcCont539NaoRemovido, "- Registros com rejeicao (206,539,897) que já haviam sido processados, porém não foram remo" +
        "vidos da tabela.");
            this.chkProcCont539NaoRemovido.UseVisualStyleBackColor = true;
            // This handler is named checkBox1_CheckedChanged_1, unlike the others in the group,
            // which follow their control names. Look for that exact name when tracing item 16.
            this.chkProcCont539NaoRemovido.CheckedChanged += new System.EventHandler(this.checkBox1_CheckedChanged_1);
            // chkProcXMLEfetivoRVCancelado
            // 
            this.chkProcXMLEfetivoRVCancelado.AutoSize = true;
            // Item 15 starts disabled, so the user cannot tick it, and its Checked value stays at
            // the default false. Together with items 1 and 9, it is one of three boxes in this
            // group created disabled.
            this.chkProcXMLEfetivoRVCancelado.Enabled = false;
            this.chkProcXMLEfetivoRVCancelado.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.chkProcXMLEfetivoRVCancelado.Location = new System.Drawing.Point(201, 148);
            this.chkProcXMLEfetivoRVCancelado.Name = "chkProcXMLEfetivoRVCancelado";
            this.chkProcXMLEfetivoRVCancelado.Size = new System.Drawing.Size(196, 17);
            this.chkProcXMLEfetivoRVCancelado.TabIndex = 49;
            this.chkProcXMLEfetivoRVCancelado.Text = "15. XML Efetivo com RV cancelado";
            this.tp.SetToolTip(this.chkProcXMLEfetivoRVCancelado, "Processamento Obsoleto - Desabilitado");
            this.chkProcXMLEfetivoRVCancelado.UseVisualStyleBackColor = true;
            this.chkProcXMLEfetivoRVCancelado.CheckedChanged += new System.EventHandler(this.chkProcXMLEfetivoRVCancelado_CheckedChanged);
            // 
            // chkProcXMLCancRVEfetivo
            // 
            this.chkProcXMLCancRVEfetivo.AutoSize = true;
            this.chkProcXMLCancRVEfetivo.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.chkProcXMLCancRVEfetivo.Location = new System.Drawing.Point(201, 127);
            this.chkProcXMLCancRVEfetivo.Name = "chkProcXMLCancRVEfetivo";
            this.chkProcXMLCancRVEfetivo.Size = new System.Drawing.Size(196, 17);
            this.chkProcXMLCancRVEfetivo.TabIndex = 48;
            this.chkProcXMLCancRVEfetivo.Text = "14. XML Cancelado com RV efetivo";
            this.tp.SetToolTip(this.chkProcXMLCancRVEfetivo, "- Registros na WSLinearArqs e LogCFe com status de cancelado, porém RV efetivo");
            this.chkProcXMLCancRVEfetivo.UseVisualStyleBackColor = true;
            this.chkProcXMLCancRVEfetivo.CheckedChanged += new System.EventHandler(this.chkProcXMLCancRVEfetivo_CheckedChanged);
            // 
            // chkProcDataIncorreta
            // 
            this.chkProcDataIncorreta.AutoSize = true;
            this.chkProcDataIncorreta.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.chkProcDataIncorreta.Location = new System.Drawing.Point(201, 106);
            this.chkProcDataIncorreta.Name = "chkProcDataIncorreta";
            this.chkProcDataIncorreta.Size = new System.Drawing.Size(147, 17);
            this.chkProcDataIncorreta.TabIndex = 47;
            this.chkProcDataIncorreta.Text = "13. Corrigir Data Incorreta";
            // The tooltip text for this box comes from the resource key
            // "chkProcDataIncorreta.ToolTip", not from an inline string. The same applies to items
            // 11 and 1. Renaming these controls does not rename the resource keys, so the lookups
            // would still use the old names.
            this.tp.SetToolTip(this.chkProcDataIncorreta, resources.GetString("chkProcDataIncorreta.ToolTip"));
            this.chkProcDataIncorreta.UseVisualStyleBackColor = true;
            this.chkProcDataIncorreta.CheckedChanged += new System.EventHandler(this.chkProcDataIncorreta_CheckedChanged);
            // 
            // chkProcDuplicidade
            // 
            this.chkProcDuplicidade.AutoSize = true;
            this.chkProcDuplicidade.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.chkProcDuplicidade.Location = new System.Drawing.Point(201, 85);
            this.chkProcDuplicidade.Name = "chkProcDuplicidade";
            this.chkProcDuplicidade.Size = new System.Drawing.Size(169, 17);
            this.chkProcDuplicidade.TabIndex = 46;
            this.chkProcDuplicidade.Text = "12. Corrigir Registro Duplicado";
            this.tp.SetToolTip(this.chkProcDuplicidade, "- Registros na WSLinearArqs e LogCFe com numeração em duplicidade.");
            this.chkProcDuplicidade.UseVisualStyleBackColor = true;
            this.chkProcDuplicidade.CheckedChanged += new System.EventHandler(this.chkProcDuplicidade_CheckedChanged);
            // 
            // chkProcRVSemNFCe
            // 
            this.chkProcRVSemNFCe.AutoSize = true;
            this.chkProcRVSemNFCe.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.chkProcRVSemNFCe.Location = new System.Drawing.Point(201, 64);
            this.chkProcRVSemNFCe.Name = "chkProcRVSemNFCe";
            this.chkProcRVSemNFCe.Size = new System.Drawing.Size(203, 17);
            this.chkProcRVSemNFCe.TabIndex = 45;
            this.chkProcRVSemNFCe.Text = "11. RV Sem Relacionamento de XML";
            this.tp.SetToolTip(this.chkProcRVSemNFCe, resources.GetString("chkProcRVSemNFCe.ToolTip"));
            this.chkProcRVSemNFCe.UseVisualStyleBackColor = true;
            this.chkProcRVSemNFCe.CheckedChanged += new System.EventHandler(this.chkProcRVSemNFCe_CheckedChanged);
            // 
            // chkProcDivXMLEmpresa
            // 
            this.chkProcDivXMLEmpresa.AutoSize = true;
            this.chkProcDivXMLEmpresa.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.chkProcDivXMLEmpresa.Location = new System.Drawing.Point(201, 43);
            this.chkProcDivXMLEmpresa.Name = "chkProcDivXMLEmpresa";
            this.chkProcDivXMLEmpresa.Size = new System.Drawing.Size(170, 17);
            this.chkProcDivXMLEmpresa.TabIndex = 44;
            this.chkProcDivXMLEmpresa.Text = "10. Divergência XML Empresa";
            this.tp.SetToolTip(this.chkProcDivXMLEmpresa, "- Identificar e remover Registros na LogCFe/Trib/Pis, de XMLs de caixas de outra e" +
        "mpresa.");
            this.chkProcDivXMLEmpresa.UseVisualStyleBackColor = true;
            this.chkProcDivXMLEmpresa.CheckedChanged += new System.EventHandler(this.chkProcDivXMLEmpresa_CheckedChanged);
            // 
            // chkProcStatusRej
            // 
            this.chkProcStatusRej.AutoSize = true;
            // Item 9 also starts disabled. Its handler is still attached, so if the box is enabled
            // and ticked later, chkProcStatusRej_CheckedChanged runs like any other.
            this.chkProcStatusRej.Enabled = false;
            this.chkProcStatusRej.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.chkProcStatusRej.Location = new System.Drawing.Point(201, 22);
            this.chkProcStatusRej.Name = "chkProcStatusRej";
            this.chkProcStatusRej.Size = new System.Drawing.Size(163, 17);
            this.chkProcStatusRej.TabIndex = 43;
            this.chkProcStatusRej.Text = "9. Registros Status Rejeitado";
            this.tp.SetToolTip(this.chkProcStatusRej, "- Registros com status de Rejeitado no sistema.");
            this.chkProcStatusRej.UseVisualStyleBackColor = true;
            this.chkProcStatusRej.CheckedChanged += new System.EventHandler(this.chkProcStatusRej_CheckedChanged);
            // 
            // chkProcChaveDup
            // 
            this.chkProcChaveDup.AutoSize = true;
            this.chkProcChaveDup.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            // Item 8 is the lowest box in the left column. It sits at y = 197 and, at 17 px tall,
            // ends at 214, inside the 227 px group.
            this.chkProcChaveDup.Location = new System.Drawing.Point(15, 197);
            this.chkProcChaveDup.Name = "chkProcChaveDup";
            this.chkProcChaveDup.Size = new System.Drawing.Size(173, 17);
            this.chkProcChaveDup.TabIndex = 42;
            this.chkProcChaveDup.Text = "8. Chave de Acesso Duplicada";
            this.tp.SetToolTip(this.chkProcChaveDup, "- Registros em que na tabela WSArqs a coluna chv_nfce está duplicado com o mesmo v" +
        "alor.");
            this.chkProcChaveDup.UseVisualStyleBackColor = true;
            this.chkProcChaveDup.CheckedChanged += new System.EventHandler(this.chkProcChaveDup_CheckedChanged);
            // 
            // chkProcContFalt
            // 
            this.chkProcContFalt.AutoSize = true;
            // Item 1 is the third box created disabled. Its caption uses \r\n to break onto two
            // lines, which is why its Size is 30 px tall. With AutoSize on, the control recomputes
            // its size from the text at run time. The Size here is only the starting value.
            this.chkProcContFalt.Enabled = false;
            this.chkProcContFalt.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.chkProcContFalt.Location = new System.Drawing.Point(15, 19);
            this.chkProcContFalt.Name = "chkProcContFalt";
            this.chkProcContFalt.Size = new System.Drawing.Size(181, 30);
            this.chkProcContFalt.TabIndex = 41;
            this.chkProcContFalt.Text = "1. Contingencias Faltantes tanto \r\nna WSArqs quanto LogCFe";
            this.tp.SetToolTip(this.chkProcContFalt, resources.GetString("chkProcContFalt.ToolTip"));
            this.chkProcContFalt.UseVisualStyleBackColor = true;
            this.chkProcContFalt.CheckedChanged += new System.EventHandler(this.chkProcContFalt_CheckedChanged);
            // 
            // chkProcPendTrans
            // 
            this.chkProcPendTrans.AutoSize = true;
            this.chkProcPendTrans.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            // The left column steps 20 px between single-line boxes: items 2 to 5 sit at y = 50,
            // 70, 90 and 110. Two-line boxes take more room: item 6 at y = 130 ends at 160, and
            // item 7 at y = 161 ends at 191.
            this.chkProcPendTrans.Location = new System.Drawing.Point(15, 110);
            this.chkProcPendTrans.Name = "chkProcPendTrans";
            this.chkProcPendTrans.Size = new System.Drawing.Size(162, 17);
            this.chkProcPendTrans.TabIndex = 40;
            this.chkProcPendTrans.Text = "5. Pendente não Transmitido";
            this.tp.SetToolTip(this.chkProcPendTrans, "- Registros na WSArqs com status de pendente (status_arq = 3), ou seja ainda não " +
        "foram verificados.");
            this.chkProcPendTrans.UseVisualStyleBackColor = true;
            this.chkProcPendTrans.CheckedChanged += new System.EventHandler(this.chkProcPendTrans_CheckedChanged);
            // 
            // chkProcContTrans
            // 
            this.chkProcContTrans.AutoSize = true;
            this.chkProcContTrans.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.chkProcContTrans.Location = new System.Drawing.Point(15, 90);
            this.chkProcContTrans.Name = "chkProcContTrans";
            this.chkProcContTrans.Size = new System.Drawing.Size(178, 17);
            this.chkProcContTrans.TabIndex = 39;
            this.chkProcContTrans.Text = "4. Contingência não Transmitida";
            this.tp.SetToolTip(this.chkProcContTrans, "- Registros na WSArqs com status de contingencia (status_arq = 9), ou seja ainda " +
        "não foram transmitidas.");
            this.chkProcContTrans.UseVisualStyleBackColor = true;
            this.chkProcContTrans.CheckedChanged += new System.EventHandler(this.chkProcContTrans_CheckedChanged);
            // 
            // chkProcDivValor
            // 
            this.chkProcDivValor.AutoSize = true;
            this.chkProcDivValor.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.chkProcDivValor.Location = new System.Drawing.Point(15, 161);
            this.chkProcDivValor.Name = "chkProcDivValor";
            this.chkProcDivValor.Size = new System.Drawing.Size(138, 30);
            this.chkProcDivValor.TabIndex = 38;
            this.chkProcDivValor.Text = "7. Divergência LogCFe \r\ncom LogCFeTrib/Pis";
            this.tp.SetToolTip(this.chkProcDivValor, "- Registros autorizados em que o valor da operação (vl_opr) na LogCFe está diverg" +
        "ente da LogCFeTrib/LogCFePis.");
            this.chkProcDivValor.UseVisualStyleBackColor = true;
            this.chkProcDivValor.CheckedChanged += new System.EventHandler(this.chkProcDivValor_CheckedChanged);
            // 
            // chkProcFaltLogCFe
            // 
            this.chkProcFaltLogCFe.AutoSize = true;
            this.chkProcFaltLogCFe.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.chkProcFaltLogCFe.Location = new System.Drawing.Point(15, 70);
            this.chkProcFaltLogCFe.Name = "chkProcFaltLogCFe";
            this.chkProcFaltLogCFe.Size = new System.Drawing.Size(168, 17);
            this.chkProcFaltLogCFe.TabIndex = 37;
            this.chkProcFaltLogCFe.Text = "3. Registros Faltantes LogCFe";
            this.tp.SetToolTip(this.chkProcFaltLogCFe, "- Identificar registros na WSArqs que não existem na tabela LogCFe.");
            this.chkProcFaltLogCFe.UseVisualStyleBackColor = true;
            this.chkProcFaltLogCFe.CheckedChanged += new System.EventHandler(this.chkProcFaltLogCFe_CheckedChanged);
            // 
            // chkProcFaltWSArqs
            // 
            this.chkProcFaltWSArqs.AutoSize = true;
            this.chkProcFaltWSArqs.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.chkProcFaltWSArqs.Location = new System.Drawing.Point(15, 50);
            this.chkProcFaltWSArqs.Name = "chkProcFaltWSArqs";
            this.chkProcFaltWSArqs.Size = new System.Drawing.Size(170, 17);
            this.chkProcFaltWSArqs.TabIndex = 36;
            this.chkProcFaltWSArqs.Text = "2. Registros Faltantes WSArqs";
            this.tp.SetToolTip(this.chkProcFaltWSArqs, "- Identificar registros na LogCFe que não existem na tabela WSArqs.");
            this.chkProcFaltWSArqs.UseVisualStyleBackColor = true;
            this.chkProcFaltWSArqs.CheckedChanged += new System.EventHandler(this.chkProcFaltWSArqs_CheckedChanged);
            // 
            // chkProcDivStatus
            // 
            this.chkProcDivStatus.AutoSize = true;
            this.chkProcDivStatus.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.chkProcDivStatus.Location = new System.Drawing.Point(15, 130);
            this.chkProcDivStatus.Name = "chkProcDivStatus";
            this.chkProcDivStatus.Size = new System.Drawing.Size(131, 30);
            // Tab order runs by TabIndex from 35 to 50 across this group. The left column is
            // visited in the order 6, 2, 3, 7, 4, 5, 1, 8, and then the right column from 9 to 16.
            // Keyboard focus therefore does not follow the printed numbers in the left column.
            this.chkProcDivStatus.TabIndex = 35;
            this.chkProcDivStatus.Text = "6. Divergência Status \r\n  WSArqs x LogCFe";
            this.tp.SetToolTip(this.chkProcDivStatus, "- Registros o qual o status na WSArqs (status_arq) não está igual ao status da Lo" +
        "gCFe (cod_sit).");
            this.chkProcDivStatus.UseVisualStyleBackColor = true;
            this.chkProcDivStatus.CheckedChanged += new System.EventHandler(this.chkProcDivStatus_CheckedChanged);
            // 
            // gbSalvarLogs
            // 
            this.gbSalvarLogs.Controls.Add(this.lblRV);
            this.gbSalvarLogs.Controls.Add(this.txtNrv);
            this.gbSalvarLogs.Controls.Add(this.checkVelleTo);
            this.gbSalvarLogs.Controls.Add(this.checkLogsWS);
            this.gbSalvarLogs.Controls.Add(this.checkClisitef);
            this.gbSalvarLogs.Controls.Add(this.checkTF);
            this.gbSalvarLogs.Controls.Add(this.checkRV);
            this.gbSalvarLogs.Controls.Add(this.checkSelfPDV);
            this.gbSalvarLogs.Controls.Add(this.checkTeclado);
            this.gbSalvarLogs.Controls.Add(this.checkPDVBeltaro);
            this.gbSalvarLogs.Controls.Add(this.checkCyteDor);
            this.gbSalvarLogs.Controls.Add(this.checkNFCe);
            this.gbSalvarLogs.Controls.Add(this.checkClientes);
            this.gbSalvarLogs.Controls.Add(this.checkOpr);
            this.gbSalvarLogs.Controls.Add(this.checkPluPromo);
            this.gbSalvarLogs.Controls.Add(this.checkPlu);
            this.gbSalvarLogs.Controls.Add(this.checkCFe);
            // The box sits at x = 362, 2 px to the right of gbProcRegistros. It was added to
            // panelProc after that box, so at start it is drawn behind it even though both are
            // visible.
            this.gbSalvarLogs.Location = new System.Drawing.Point(362, 5);
            this.gbSalvarLogs.Name = "gbSalvarLogs";
            this.gbSalvarLogs.Size = new System.Drawing.Size(418, 227);
            this.gbSalvarLogs.TabIndex = 65;
            this.gbSalvarLogs.TabStop = false;
            this.gbSalvarLogs.Text = "Salvar Logs";
            //
            // lblRV
            //
            this.lblRV.AutoSize = true;
            // lblRV starts at x = 215 and is 78 px wide, so it ends at 293. txtNrv starts at x =
            // 296, leaving a 3 px gap so the caption reads as the box's label.
            this.lblRV.Location = new System.Drawing.Point(215, 157);
            this.lblRV.Name = "lblRV";
            this.lblRV.Size = new System.Drawing.Size(78, 13);
            this.lblRV.TabIndex = 16;
            this.lblRV.Text = "Informe N° RV:";
            //
            // txtNrv
            //
            this.txtNrv.Location = new System.Drawing.Point(296, 153);
            this.txtNrv.Name = "txtNrv";
            this.txtNrv.Size = new System.Drawing.Size(110, 20);
            this.txtNrv.TabIndex = 15;
            //
            // checkVelleTo
            // 
            this.checkVelleTo.AutoSize = true;
            // For a two-state check box, setting Checked to true already sets CheckState to
            // Checked. The second line agrees with the first, and either alone gives the same
            // result. All fifteen file boxes start ticked this way, so by default every listed
            // file is selected.
            this.checkVelleTo.Checked = true;
            this.checkVelleTo.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkVelleTo.Location = new System.Drawing.Point(5, 180);
            this.checkVelleTo.Name = "checkVelleTo";
            this.checkVelleTo.Size = new System.Drawing.Size(114, 17);
            this.checkVelleTo.TabIndex = 14;
            this.checkVelleTo.Text = "08. VelleTo.txt";
            this.checkVelleTo.UseVisualStyleBackColor = true;
            // 
            // checkLogsWS
            // 
            this.checkLogsWS.AutoSize = true;
            this.checkLogsWS.Checked = true;
            this.checkLogsWS.CheckState = System.Windows.Forms.CheckState.Checked;
            // checkLogsWS is the only box in this group that sets its own font. gbSalvarLogs sets
            // none, so the other fourteen boxes take the font inherited from their containers.
            this.checkLogsWS.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.checkLogsWS.Location = new System.Drawing.Point(220, 111);
            this.checkLogsWS.Name = "checkLogsWS";
            this.checkLogsWS.Size = new System.Drawing.Size(117, 17);
            this.checkLogsWS.TabIndex = 13;
            this.checkLogsWS.Text = "15. Logs WSLinear";
            this.checkLogsWS.UseVisualStyleBackColor = true;
            // 
            // checkClisitef
            // 
            this.checkClisitef.AutoSize = true;
            this.checkClisitef.Checked = true;
            this.checkClisitef.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkClisitef.Location = new System.Drawing.Point(220, 65);
            this.checkClisitef.Name = "checkClisitef";
            this.checkClisitef.Size = new System.Drawing.Size(92, 17);
            this.checkClisitef.TabIndex = 12;
            this.checkClisitef.Text = "13. Clissitef.ini";
            this.checkClisitef.UseVisualStyleBackColor = true;
            // 
            // checkTF
            // 
            this.checkTF.AutoSize = true;
            this.checkTF.Checked = true;
            this.checkTF.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkTF.Location = new System.Drawing.Point(220, 42);
            this.checkTF.Name = "checkTF";
            this.checkTF.Size = new System.Drawing.Size(71, 17);
            this.checkTF.TabIndex = 11;
            this.checkTF.Text = "12. TF.txt";
            this.checkTF.UseVisualStyleBackColor = true;
            // 
            // checkRV
            // 
            this.checkRV.AutoSize = true;
            this.checkRV.Checked = true;
            this.checkRV.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkRV.Location = new System.Drawing.Point(220, 134);
            this.checkRV.Name = "checkRV";
            this.checkRV.Size = new System.Drawing.Size(73, 17);
            this.checkRV.TabIndex = 10;
            this.checkRV.Text = "11. RV.txt";
            this.checkRV.UseVisualStyleBackColor = true;
            // Only two of the fifteen file boxes get a CheckedChanged handler here: checkRV and
            // checkTeclado. The others raise the event with nothing attached in this method, so
            // their state is read only when other code checks Checked.
            this.checkRV.CheckedChanged += new System.EventHandler(this.checkRV_CheckedChanged);
            //
            // checkSelfPDV
            // 
            this.checkSelfPDV.AutoSize = true;
            this.checkSelfPDV.Checked = true;
            this.checkSelfPDV.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkSelfPDV.Location = new System.Drawing.Point(220, 88);
            this.checkSelfPDV.Name = "checkSelfPDV";
            this.checkSelfPDV.Size = new System.Drawing.Size(98, 17);
            this.checkSelfPDV.TabIndex = 9;
            this.checkSelfPDV.Text = "14. SelfPDV.txt";
            this.checkSelfPDV.UseVisualStyleBackColor = true;
            // 
            // checkTeclado
            // 
            this.checkTeclado.AutoSize = true;
            this.checkTeclado.Checked = true;
            this.checkTeclado.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkTeclado.Location = new System.Drawing.Point(220, 19);
            this.checkTeclado.Name = "checkTeclado";
            this.checkTeclado.Size = new System.Drawing.Size(97, 17);
            this.checkTeclado.TabIndex = 8;
            this.checkTeclado.Text = "10. Teclado.txt";
            this.checkTeclado.UseVisualStyleBackColor = true;
            // The handler for Teclado.txt is named checkBox9_CheckedChanged, a name that does not
            // follow the control name.
            this.checkTeclado.CheckedChanged += new System.EventHandler(this.checkBox9_CheckedChanged);
            // 
            // checkPDVBeltaro
            // 
            this.checkPDVBeltaro.AutoSize = true;
            this.checkPDVBeltaro.Checked = true;
            this.checkPDVBeltaro.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkPDVBeltaro.Location = new System.Drawing.Point(5, 204);
            this.checkPDVBeltaro.Name = "checkPDVBeltaro";
            this.checkPDVBeltaro.Size = new System.Drawing.Size(98, 17);
            this.checkPDVBeltaro.TabIndex = 7;
            this.checkPDVBeltaro.Text = "09. PDVBeltaro.ini";
            this.checkPDVBeltaro.UseVisualStyleBackColor = true;
            // 
            // checkCyteDor
            // 
            this.checkCyteDor.AutoSize = true;
            this.checkCyteDor.Checked = true;
            this.checkCyteDor.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkCyteDor.Location = new System.Drawing.Point(5, 157);
            this.checkCyteDor.Name = "checkCyteDor";
            this.checkCyteDor.Size = new System.Drawing.Size(160, 17);
            this.checkCyteDor.TabIndex = 6;
            this.checkCyteDor.Text = "07. CyteDor.txt";
            this.checkCyteDor.UseVisualStyleBackColor = true;
            // 
            // checkNFCe
            // 
            this.checkNFCe.AutoSize = true;
            this.checkNFCe.Checked = true;
            this.checkNFCe.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkNFCe.Location = new System.Drawing.Point(5, 134);
            this.checkNFCe.Name = "checkNFCe";
            this.checkNFCe.Size = new System.Drawing.Size(85, 17);
            this.checkNFCe.TabIndex = 5;
            this.checkNFCe.Text = "06. NFCe.txt";
            this.checkNFCe.UseVisualStyleBackColor = true;
            // 
            // checkClientes
            // 
            this.checkClientes.AutoSize = true;
            this.checkClientes.Checked = true;
            this.checkClientes.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkClientes.Location = new System.Drawing.Point(5, 111);
            this.checkClientes.Name = "checkClientes";
            this.checkClientes.Size = new System.Drawing.Size(104, 17);
            this.checkClientes.TabIndex = 4;
            this.checkClientes.Text = "05. Clientes.mdb";
            this.checkClientes.UseVisualStyleBackColor = true;
            // 
            // checkOpr
            // 
            this.checkOpr.AutoSize = true;
            this.checkOpr.Checked = true;
            this.checkOpr.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkOpr.Location = new System.Drawing.Point(5, 88);
            this.checkOpr.Name = "checkOpr";
            this.checkOpr.Size = new System.Drawing.Size(90, 17);
            this.checkOpr.TabIndex = 3;
            this.checkOpr.Text = "04. OPR.mdb";
            this.checkOpr.UseVisualStyleBackColor = true;
            // 
            // checkPluPromo
            // 
            this.checkPluPromo.AutoSize = true;
            this.checkPluPromo.Checked = true;
            this.checkPluPromo.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkPluPromo.Location = new System.Drawing.Point(5, 65);
            this.checkPluPromo.Name = "checkPluPromo";
            this.checkPluPromo.Size = new System.Drawing.Size(112, 17);
            this.checkPluPromo.TabIndex = 2;
            this.checkPluPromo.Text = "03. PluPromo.mdb";
            this.checkPluPromo.UseVisualStyleBackColor = true;
            // 
            // checkPlu
            // 
            this.checkPlu.AutoSize = true;
            this.checkPlu.Checked = true;
            this.checkPlu.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkPlu.Location = new System.Drawing.Point(5, 42);
            this.checkPlu.Name = "checkPlu";
            this.checkPlu.Size = new System.Drawing.Size(80, 17);
            this.checkPlu.TabIndex = 1;
            this.checkPlu.Text = "02. Plu.db3";
            this.checkPlu.UseVisualStyleBackColor = true;
            // 
            // checkCFe
            // 
            this.checkCFe.AutoSize = true;
            this.checkCFe.Checked = true;
            this.checkCFe.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkCFe.Location = new System.Drawing.Point(5, 19);
            this.checkCFe.Name = "checkCFe";
            this.checkCFe.Size = new System.Drawing.Size(84, 17);
            this.checkCFe.TabIndex = 0;
            this.checkCFe.Text = "01. CFe.db3";
            this.checkCFe.UseVisualStyleBackColor = true;
            // 
            // gbPesquisa
            // 
            this.gbPesquisa.Controls.Add(this.chkProcTodos);
            this.gbPesquisa.Controls.Add(this.txtCodRej);
            this.gbPesquisa.Controls.Add(this.label45);
            this.gbPesquisa.Controls.Add(this.cboTipoExec);
            this.gbPesquisa.Controls.Add(this.label36);
            this.gbPesquisa.Controls.Add(this.chkFiltroData);
            this.gbPesquisa.Controls.Add(this.btnProcPesquisar);
            this.gbPesquisa.Controls.Add(this.txtProcLimite);
            this.gbPesquisa.Controls.Add(this.label42);
            this.gbPesquisa.Controls.Add(this.chkProcNaoProc);
            this.gbPesquisa.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.gbPesquisa.Location = new System.Drawing.Point(3, 145);
            this.gbPesquisa.Name = "gbPesquisa";
            this.gbPesquisa.Size = new System.Drawing.Size(350, 118);
            this.gbPesquisa.TabIndex = 65;
            this.gbPesquisa.TabStop = false;
            this.gbPesquisa.Text = "Pesquisar Registros no GRID";
            // 
            // chkProcTodos
            // 
            this.chkProcTodos.Checked = true;
            this.chkProcTodos.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkProcTodos.Location = new System.Drawing.Point(195, 12);
            this.chkProcTodos.Name = "chkProcTodos";
            this.chkProcTodos.Size = new System.Drawing.Size(149, 30);
            this.chkProcTodos.TabIndex = 69;
            this.chkProcTodos.Text = "Exibir Todos os Tipos de  \r\nProcessamentos";
            this.chkProcTodos.UseVisualStyleBackColor = true;
            // 
            // txtCodRej
            // 
            this.txtCodRej.Location = new System.Drawing.Point(6, 88);
            // MaxLength 4 limits typed or pasted input to four characters, so a digits-only code
            // is at most 9999. Text assigned from code is not limited by MaxLength. The field
            // starts at "0", and txtCodRej_KeyPress sees each character before it is inserted.
            this.txtCodRej.MaxLength = 4;
            this.txtCodRej.Name = "txtCodRej";
            this.txtCodRej.Size = new System.Drawing.Size(46, 20);
            this.txtCodRej.TabIndex = 68;
            this.txtCodRej.Text = "0";
            this.txtCodRej.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtCodRej_KeyPress);
            // 
            // label45
            // 
            this.label45.AutoSize = true;
            this.label45.Location = new System.Drawing.Point(3, 72);
            this.label45.Name = "label45";
            this.label45.Size = new System.Drawing.Size(77, 13);
            this.label45.TabIndex = 67;
            this.label45.Text = "Cod. Rejeição:";
            // 
            // cboTipoExec
            // 
            this.cboTipoExec.FormattingEnabled = true;
            // The first item is an empty string, which gives a blank choice alongside "Automatico"
            // and "Manual". DropDownStyle is left at its default, DropDown, so the user may also
            // type free text that matches none of the items. No SelectedIndex is set, so the box
            // starts with index -1 and empty Text.
            this.cboTipoExec.Items.AddRange(new object[] {
            "",
            "Automatico",
            "Manual"});
            this.cboTipoExec.Location = new System.Drawing.Point(95, 88);
            this.cboTipoExec.Name = "cboTipoExec";
            this.cboTipoExec.Size = new System.Drawing.Size(88, 21);
            this.cboTipoExec.TabIndex = 66;
            // 
            // label36
            // 
            this.label36.AutoSize = true;
            this.label36.Location = new System.Drawing.Point(92, 72);
            this.label36.Name = "label36";
            this.label36.Size = new System.Drawing.Size(97, 13);
            this.label36.TabIndex = 65;
            this.label36.Text = "Tipo de Execução:";
            //
            // chkFiltroData
            //
            this.chkFiltroData.AutoSize = true;
            this.chkFiltroData.Location = new System.Drawing.Point(6, 19);
            this.chkFiltroData.Name = "chkFiltroData";
            this.chkFiltroData.Size = new System.Drawing.Size(183, 17);
            this.chkFiltroData.TabIndex = 64;
            // chkFiltroData starts unchecked, so the date filter is off until the user ticks it.
            // Nothing is attached to its CheckedChanged here.
            this.chkFiltroData.Text = "Filtro por Data de Processamento";
            this.chkFiltroData.UseVisualStyleBackColor = true;
            //
            // btnProcPesquisar
            // 
            this.btnProcPesquisar.Location = new System.Drawing.Point(195, 84);
            this.btnProcPesquisar.Name = "btnProcPesquisar";
            this.btnProcPesquisar.Size = new System.Drawing.Size(94, 26);
            this.btnProcPesquisar.TabIndex = 51;
            this.btnProcPesquisar.Text = "Exibir Registros";
            this.btnProcPesquisar.UseVisualStyleBackColor = true;
            // The button caption reads "Exibir Registros". A click runs btnProcPesquisar_Click,
            // which is a separate handler from btnProcProcessar_Click.
            this.btnProcPesquisar.Click += new System.EventHandler(this.btnProcPesquisar_Click);
            // 
            // txtProcLimite
            // 
            this.txtProcLimite.Location = new System.Drawing.Point(195, 58);
            this.txtProcLimite.MaxLength = 4;
            this.txtProcLimite.Name = "txtProcLimite";
            this.txtProcLimite.Size = new System.Drawing.Size(43, 20);
            this.txtProcLimite.TabIndex = 58;
            // The display limit starts at "50". With MaxLength 4, keyboard input tops out at four
            // characters, so 9999 for digits. txtProcLimite_KeyPress sees each character before it
            // reaches the box.
            this.txtProcLimite.Text = "50";
            this.txtProcLimite.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtProcLimite_KeyPress);
            // 
            // label42
            // 
            this.label42.AutoSize = true;
            this.label42.Location = new System.Drawing.Point(192, 45);
            this.label42.Name = "label42";
            this.label42.Size = new System.Drawing.Size(125, 13);
            this.label42.TabIndex = 59;
            this.label42.Text = "Limite de Exibição GRID:";
            // 
            // chkProcNaoProc
            // 
            this.chkProcNaoProc.AutoSize = true;
            this.chkProcNaoProc.Location = new System.Drawing.Point(6, 37);
            this.chkProcNaoProc.Name = "chkProcNaoProc";
            this.chkProcNaoProc.Size = new System.Drawing.Size(176, 30);
            this.chkProcNaoProc.TabIndex = 53;
            this.chkProcNaoProc.Text = "Exibir apenas registros \r\nNÃO Processados e Pendentes";
            // chkProcNaoProc starts unchecked. Its two-line caption makes it 30 px tall, so it
            // sits at y = 37, between chkFiltroData at y = 19 and the code and type fields at y =
            // 72 and below.
            this.chkProcNaoProc.UseVisualStyleBackColor = true;
            // 
            // groupBox8
            // 
            this.groupBox8.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            // groupBox8 sits at (786,3) and is 365 by 260, so it ends at x = 1151 inside the 1160
            // px panel. It is anchored top, left and right, so it widens with the panel.
            // txtProcRetorno inside it is anchored the same way and widens along with it.
            this.groupBox8.Controls.Add(this.label63);
            this.groupBox8.Controls.Add(this.lblProcTotalPendente);
            this.groupBox8.Controls.Add(this.lblProcStatus);
            this.groupBox8.Controls.Add(this.label43);
            this.groupBox8.Controls.Add(this.txtProcRetorno);
            this.groupBox8.Controls.Add(this.picAtivadoEngrenagem);
            this.groupBox8.Controls.Add(this.picDesativadoEngrenagem);
            this.groupBox8.Controls.Add(this.label38);
            this.groupBox8.Controls.Add(this.label37);
            this.groupBox8.Controls.Add(this.lblProcUltReg);
            this.groupBox8.Controls.Add(this.label39);
            this.groupBox8.Controls.Add(this.label40);
            this.groupBox8.Controls.Add(this.lblProcTotal);
            this.groupBox8.Controls.Add(this.lblProcTotalCorrigido);
            this.groupBox8.Controls.Add(this.lblProcTotalNaoCorrigido);
            this.groupBox8.Controls.Add(this.picDesativado);
            this.groupBox8.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.groupBox8.Location = new System.Drawing.Point(786, 3);
            this.groupBox8.Name = "groupBox8";
            this.groupBox8.Size = new System.Drawing.Size(365, 260);
            this.groupBox8.TabIndex = 63;
            this.groupBox8.TabStop = false;
            this.groupBox8.Text = "Monitoramento";
            //
            // label63
            //
            this.label63.AutoSize = true;
            // Captions sit at x = 151 and their values at x = 272 on rows y = 39, 57, 74 and about
            // 90. Each value label repeats its caption's colour: dark green (0,64,0) for
            // corrected, dark red (192,0,0) for not corrected, and orange for pending. The total
            // row keeps the default colour.
            this.label63.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label63.ForeColor = System.Drawing.Color.Orange;
            this.label63.Location = new System.Drawing.Point(151, 91);
            this.label63.Name = "label63";
            this.label63.Size = new System.Drawing.Size(71, 13);
            this.label63.TabIndex = 66;
            this.label63.Text = "Pendentes:";
            //
            // lblProcTotalPendente
            //
            this.lblProcTotalPendente.AutoSize = true;
            this.lblProcTotalPendente.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblProcTotalPendente.ForeColor = System.Drawing.Color.Orange;
            this.lblProcTotalPendente.Location = new System.Drawing.Point(272, 90);
            this.lblProcTotalPendente.Name = "lblProcTotalPendente";
            this.lblProcTotalPendente.Size = new System.Drawing.Size(14, 13);
            this.lblProcTotalPendente.TabIndex = 67;
            // All counters start at the text "0" with AutoSize on, so each label widens by itself
            // as more digits are written into it.
            this.lblProcTotalPendente.Text = "0";
            // 
            // lblProcStatus
            // 
            this.lblProcStatus.AutoSize = true;
            this.lblProcStatus.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblProcStatus.Location = new System.Drawing.Point(6, 16);
            this.lblProcStatus.Name = "lblProcStatus";
            this.lblProcStatus.Size = new System.Drawing.Size(320, 20);
            this.lblProcStatus.TabIndex = 64;
            // The status label uses 12 pt bold. Its starting text says processing is not running,
            // which matches the picture state below, where only the inactive gear is visible.
            this.lblProcStatus.Text = "Processamento não está em Execução";
            // 
            // label43
            // 
            this.label43.AutoSize = true;
            this.label43.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label43.Location = new System.Drawing.Point(6, 145);
            this.label43.Name = "label43";
            this.label43.Size = new System.Drawing.Size(161, 13);
            this.label43.TabIndex = 63;
            this.label43.Text = "Retorno do Monitoramento:";
            // 
            // txtProcRetorno
            // 
            this.txtProcRetorno.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtProcRetorno.Location = new System.Drawing.Point(9, 163);
            this.txtProcRetorno.Multiline = true;
            this.txtProcRetorno.Name = "txtProcRetorno";
            // The return box is multiline and read-only. The user can scroll and select its text
            // but cannot edit it, while code can still set Text.
            this.txtProcRetorno.ReadOnly = true;
            this.txtProcRetorno.ScrollBars = System.Windows.Forms.ScrollBars.Both;
            this.txtProcRetorno.Size = new System.Drawing.Size(350, 65);
            this.txtProcRetorno.TabIndex = 62;
            // 
            // picAtivadoEngrenagem
            // 
            this.picAtivadoEngrenagem.Image = ((System.Drawing.Image)(resources.GetObject("picAtivadoEngrenagem.Image")));
            this.picAtivadoEngrenagem.Location = new System.Drawing.Point(9, 46);
            this.picAtivadoEngrenagem.Name = "picAtivadoEngrenagem";
            this.picAtivadoEngrenagem.Size = new System.Drawing.Size(136, 98);
            // StretchImage scales each resource image to its box, ignoring the image's own
            // proportions. The boxes are 136 by 98, 136 by 96 and 114 by 98.
            this.picAtivadoEngrenagem.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picAtivadoEngrenagem.TabIndex = 60;
            this.picAtivadoEngrenagem.TabStop = false;
            this.picAtivadoEngrenagem.Visible = false;
            // 
            // picDesativadoEngrenagem
            // 
            this.picDesativadoEngrenagem.Image = ((System.Drawing.Image)(resources.GetObject("picDesativadoEngrenagem.Image")));
            this.picDesativadoEngrenagem.Location = new System.Drawing.Point(9, 46);
            this.picDesativadoEngrenagem.Name = "picDesativadoEngrenagem";
            this.picDesativadoEngrenagem.Size = new System.Drawing.Size(136, 96);
            this.picDesativadoEngrenagem.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picDesativadoEngrenagem.TabIndex = 61;
            this.picDesativadoEngrenagem.TabStop = false;
            // 
            // label38
            // 
            this.label38.AutoSize = true;
            this.label38.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label38.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(64)))), ((int)(((byte)(0)))));
            this.label38.Location = new System.Drawing.Point(151, 57);
            this.label38.Name = "label38";
            this.label38.Size = new System.Drawing.Size(67, 13);
            this.label38.TabIndex = 46;
            this.label38.Text = "Corrigidos:";
            // 
            // label37
            // 
            this.label37.AutoSize = true;
            this.label37.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label37.Location = new System.Drawing.Point(151, 39);
            this.label37.Name = "label37";
            this.label37.Size = new System.Drawing.Size(115, 13);
            this.label37.TabIndex = 45;
            this.label37.Text = "Total de Registros:";
            // 
            // lblProcUltReg
            // 
            this.lblProcUltReg.AutoSize = true;
            this.lblProcUltReg.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblProcUltReg.Location = new System.Drawing.Point(155, 130);
            this.lblProcUltReg.Name = "lblProcUltReg";
            // The last-record label starts empty and 0 px wide. With AutoSize on, it takes its
            // width from whatever text is written into it. It sits at (155,130), under the caption
            // label40 at y = 110.
            this.lblProcUltReg.Size = new System.Drawing.Size(0, 13);
            this.lblProcUltReg.TabIndex = 55;
            // 
            // label39
            // 
            this.label39.AutoSize = true;
            this.label39.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label39.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.label39.Location = new System.Drawing.Point(151, 74);
            this.label39.Name = "label39";
            this.label39.Size = new System.Drawing.Size(94, 13);
            this.label39.TabIndex = 47;
            this.label39.Text = "Não Corrigidos:";
            // 
            // label40
            // 
            this.label40.AutoSize = true;
            this.label40.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label40.Location = new System.Drawing.Point(151, 110);
            this.label40.Name = "label40";
            this.label40.Size = new System.Drawing.Size(161, 13);
            this.label40.TabIndex = 54;
            this.label40.Text = "Último registro processado:";
            // 
            // lblProcTotal
            // 
            this.lblProcTotal.AutoSize = true;
            this.lblProcTotal.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblProcTotal.Location = new System.Drawing.Point(272, 39);
            this.lblProcTotal.Name = "lblProcTotal";
            this.lblProcTotal.Size = new System.Drawing.Size(14, 13);
            this.lblProcTotal.TabIndex = 48;
            this.lblProcTotal.Text = "0";
            // 
            // lblProcTotalCorrigido
            // 
            this.lblProcTotalCorrigido.AutoSize = true;
            this.lblProcTotalCorrigido.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblProcTotalCorrigido.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(64)))), ((int)(((byte)(0)))));
            this.lblProcTotalCorrigido.Location = new System.Drawing.Point(272, 57);
            this.lblProcTotalCorrigido.Name = "lblProcTotalCorrigido";
            this.lblProcTotalCorrigido.Size = new System.Drawing.Size(14, 13);
            this.lblProcTotalCorrigido.TabIndex = 49;
            this.lblProcTotalCorrigido.Text = "0";
            // 
            // lblProcTotalNaoCorrigido
            // 
            this.lblProcTotalNaoCorrigido.AutoSize = true;
            this.lblProcTotalNaoCorrigido.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblProcTotalNaoCorrigido.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.lblProcTotalNaoCorrigido.Location = new System.Drawing.Point(272, 74);
            this.lblProcTotalNaoCorrigido.Name = "lblProcTotalNaoCorrigido";
            this.lblProcTotalNaoCorrigido.Size = new System.Drawing.Size(14, 13);
            this.lblProcTotalNaoCorrigido.TabIndex = 50;
            this.lblProcTotalNaoCorrigido.Text = "0";
            //
            // picDesativado
            //
            this.picDesativado.Image = ((System.Drawing.Image)(resources.GetObject("picDesativado.Image")));
            this.picDesativado.Location = new System.Drawing.Point(22, 46);
            this.picDesativado.Name = "picDesativado";
            this.picDesativado.Size = new System.Drawing.Size(114, 98);
            this.picDesativado.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picDesativado.TabIndex = 65;
            this.picDesativado.TabStop = false;
            this.picDesativado.Visible = false;
            // 
            // gbFiltros
            // 
            this.gbFiltros.Controls.Add(this.lblProcCaixas);
            // Inside gbFiltros, the start and end dates sit on the left at y = 33 and y = 74, the
            // branch combo at x = 107, and the register list at x = 181. A small untitled box at
            // the top of the list column sits next to the caption "Caixas:".
            this.gbFiltros.Controls.Add(this.chkProcCaixas);
            this.gbFiltros.Controls.Add(this.dtProcFinal);
            this.gbFiltros.Controls.Add(this.label32);
            this.gbFiltros.Controls.Add(this.label35);
            this.gbFiltros.Controls.Add(this.label34);
            this.gbFiltros.Controls.Add(this.label33);
            this.gbFiltros.Controls.Add(this.cboFilialProc);
            this.gbFiltros.Controls.Add(this.dtProcInicio);
            this.gbFiltros.Controls.Add(this.chkProcTodosCaixas);
            this.gbFiltros.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.gbFiltros.Location = new System.Drawing.Point(6, 3);
            this.gbFiltros.Name = "gbFiltros";
            this.gbFiltros.Size = new System.Drawing.Size(350, 142);
            this.gbFiltros.TabIndex = 43;
            this.gbFiltros.TabStop = false;
            this.gbFiltros.Text = "Filtros";
            //
            // lblProcCaixas
            // 
            this.lblProcCaixas.Font = new System.Drawing.Font("Arial", 8.25F, System.Drawing.FontStyle.Bold | System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            // AutoSize is not set on this label, so it keeps its fixed 176 by 41 box and wraps its
            // note inside it. It sits at (3,98) and ends at y = 139, within the 142 px filter
            // group.
            this.lblProcCaixas.ForeColor = System.Drawing.Color.Black;
            this.lblProcCaixas.Location = new System.Drawing.Point(3, 98);
            this.lblProcCaixas.Name = "lblProcCaixas";
            this.lblProcCaixas.Size = new System.Drawing.Size(176, 41);
            this.lblProcCaixas.TabIndex = 43;
            this.lblProcCaixas.Text = "Esse processamento poderá ser realizado apenas para registros de caixas NFCe";
            //
            // chkProcCaixas
            //
            this.chkProcCaixas.FormattingEnabled = true;
            this.chkProcCaixas.Location = new System.Drawing.Point(181, 33);
            this.chkProcCaixas.Name = "chkProcCaixas";
            this.chkProcCaixas.Size = new System.Drawing.Size(105, 94);
            this.chkProcCaixas.TabIndex = 40;
            // 
            // dtProcFinal
            // 
            this.dtProcFinal.Format = System.Windows.Forms.DateTimePickerFormat.Short;
            this.dtProcFinal.Location = new System.Drawing.Point(3, 74);
            this.dtProcFinal.Name = "dtProcFinal";
            this.dtProcFinal.Size = new System.Drawing.Size(95, 20);
            this.dtProcFinal.TabIndex = 31;
            // 
            // label32
            // 
            this.label32.AutoSize = true;
            this.label32.Location = new System.Drawing.Point(199, 17);
            this.label32.Name = "label32";
            this.label32.Size = new System.Drawing.Size(41, 13);
            this.label32.TabIndex = 41;
            this.label32.Text = "Caixas:";
            // 
            // label35
            // 
            this.label35.AutoSize = true;
            this.label35.Location = new System.Drawing.Point(3, 58);
            this.label35.Name = "label35";
            this.label35.Size = new System.Drawing.Size(52, 13);
            this.label35.TabIndex = 32;
            this.label35.Text = "Data Fim:";
            // 
            // label34
            // 
            this.label34.AutoSize = true;
            this.label34.Location = new System.Drawing.Point(104, 17);
            this.label34.Name = "label34";
            this.label34.Size = new System.Drawing.Size(30, 13);
            this.label34.TabIndex = 30;
            this.label34.Text = "Filial:";
            // 
            // label33
            // 
            this.label33.AutoSize = true;
            this.label33.Location = new System.Drawing.Point(2, 17);
            this.label33.Name = "label33";
            this.label33.Size = new System.Drawing.Size(63, 13);
            this.label33.TabIndex = 28;
            this.label33.Text = "Data Início:";
            // 
            // cboFilialProc
            // 
            this.cboFilialProc.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboFilialProc.FormattingEnabled = true;
            this.cboFilialProc.Items.AddRange(new object[] {
            ""});
            this.cboFilialProc.Location = new System.Drawing.Point(107, 33);
            this.cboFilialProc.Name = "cboFilialProc";
            this.cboFilialProc.Size = new System.Drawing.Size(59, 21);
            this.cboFilialProc.TabIndex = 1;
            this.cboFilialProc.SelectedIndexChanged += new System.EventHandler(this.cboFilialProc_SelectedIndexChanged);
            // 
            // dtProcInicio
            // 
            this.dtProcInicio.Format = System.Windows.Forms.DateTimePickerFormat.Short;
            this.dtProcInicio.Location = new System.Drawing.Point(3, 33);
            this.dtProcInicio.Name = "dtProcInicio";
            this.dtProcInicio.Size = new System.Drawing.Size(95, 20);
            this.dtProcInicio.TabIndex = 27;
            // 
            // chkProcTodosCaixas
            // 
            this.chkProcTodosCaixas.AutoSize = true;
            // This 15 by 14 check box has no caption. It sits at x = 181, just left of label32
            // "Caixas:" at x = 199, so that caption reads as its label. A change runs
            // chkProcTodosCaixas_CheckedChanged.
            this.chkProcTodosCaixas.Location = new System.Drawing.Point(181, 16);
            this.chkProcTodosCaixas.Name = "chkProcTodosCaixas";
            this.chkProcTodosCaixas.Size = new System.Drawing.Size(15, 14);
            this.chkProcTodosCaixas.TabIndex = 42;
            this.chkProcTodosCaixas.UseVisualStyleBackColor = true;
            this.chkProcTodosCaixas.CheckedChanged += new System.EventHandler(this.chkProcTodosCaixas_CheckedChanged);
            // 
            // btnProcProcessar
            // 
            this.btnProcProcessar.Location = new System.Drawing.Point(636, 237);
            this.btnProcProcessar.Name = "btnProcProcessar";
            this.btnProcProcessar.Size = new System.Drawing.Size(144, 26);
            this.btnProcProcessar.TabIndex = 34;
            this.btnProcProcessar.Text = "Executar Processamento";
            this.btnProcProcessar.UseVisualStyleBackColor = true;
            this.btnProcProcessar.Click += new System.EventHandler(this.btnProcProcessar_Click);
            // 
            // chkProcAtu
            // 
            this.chkProcAtu.AutoSize = true;
            // chkProcAtu starts checked, and its caption promises a 30-second grid refresh. No
            // handler is attached to it in this method, so ticking it changes only its Checked
            // state.
            this.chkProcAtu.Checked = true;
            this.chkProcAtu.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkProcAtu.Location = new System.Drawing.Point(360, 246);
            this.chkProcAtu.Name = "chkProcAtu";
            this.chkProcAtu.Size = new System.Drawing.Size(251, 17);
            this.chkProcAtu.TabIndex = 52;
            this.chkProcAtu.Text = "Atualizar GRID Automaticamente (30 segundos)";
            this.chkProcAtu.UseVisualStyleBackColor = true;
            // 
            // gbRecriarArquivos
            // 
            this.gbRecriarArquivos.Controls.Add(this.btnCancelProcessar);
            this.gbRecriarArquivos.Controls.Add(this.label62);
            this.gbRecriarArquivos.Controls.Add(this.chkRecIntervalo);
            this.gbRecriarArquivos.Controls.Add(this.gbRecIntervalo);
            this.gbRecriarArquivos.Controls.Add(this.cboRecTipoArquivo);
            this.gbRecriarArquivos.Controls.Add(this.label58);
            this.gbRecriarArquivos.Location = new System.Drawing.Point(358, 4);
            this.gbRecriarArquivos.Name = "gbRecriarArquivos";
            this.gbRecriarArquivos.Size = new System.Drawing.Size(418, 227);
            this.gbRecriarArquivos.TabIndex = 48;
            this.gbRecriarArquivos.TabStop = false;
            this.gbRecriarArquivos.Text = "Recriar Arquivo";
            this.gbRecriarArquivos.Visible = false;
            //
            // btnCancelProcessar
            //
            this.btnCancelProcessar.Location = new System.Drawing.Point(268, 41);
            this.btnCancelProcessar.Name = "btnCancelProcessar";
            this.btnCancelProcessar.Size = new System.Drawing.Size(144, 26);
            this.btnCancelProcessar.TabIndex = 2;
            this.btnCancelProcessar.Text = "Cancelar Processamento";
            this.btnCancelProcessar.UseVisualStyleBackColor = true;
            // The cancel button starts hidden. A click runs btnCancelProcessar_Click, but the
            // button cannot be clicked until something makes it visible.
            this.btnCancelProcessar.Visible = false;
            this.btnCancelProcessar.Click += new System.EventHandler(this.btnCancelProcessar_Click);
            // 
            // label62
            // 
            this.label62.Font = new System.Drawing.Font("Arial", 8.25F, System.Drawing.FontStyle.Bold | System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label62.ForeColor = System.Drawing.Color.Black;
            this.label62.Location = new System.Drawing.Point(6, 145);
            this.label62.Name = "label62";
            this.label62.Size = new System.Drawing.Size(406, 121);
            this.label62.TabIndex = 60;
            this.label62.Text = resources.GetString("label62.Text");
            // 
            // chkRecIntervalo
            // 
            this.chkRecIntervalo.AutoSize = true;
            // The range check box starts checked, and a change runs
            // chkRecIntervalo_CheckedChanged. gbRecIntervalo, directly below at y = 65, holds the
            // consultation type and the start and end numbers that this box refers to.
            this.chkRecIntervalo.Checked = true;
            this.chkRecIntervalo.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkRecIntervalo.Location = new System.Drawing.Point(9, 50);
            this.chkRecIntervalo.Name = "chkRecIntervalo";
            this.chkRecIntervalo.Size = new System.Drawing.Size(180, 17);
            this.chkRecIntervalo.TabIndex = 8;
            this.chkRecIntervalo.Text = "Informar intervalo de Numeração";
            this.chkRecIntervalo.UseVisualStyleBackColor = true;
            this.chkRecIntervalo.CheckedChanged += new System.EventHandler(this.chkRecIntervalo_CheckedChanged);
            // 
            // gbRecIntervalo
            // 
            this.gbRecIntervalo.Controls.Add(this.txtRecNumFinal);
            this.gbRecIntervalo.Controls.Add(this.txtRecNumInicial);
            this.gbRecIntervalo.Controls.Add(this.label61);
            this.gbRecIntervalo.Controls.Add(this.label60);
            this.gbRecIntervalo.Controls.Add(this.cboRecTipoConsulta);
            this.gbRecIntervalo.Controls.Add(this.label59);
            this.gbRecIntervalo.Location = new System.Drawing.Point(6, 65);
            this.gbRecIntervalo.Name = "gbRecIntervalo";
            this.gbRecIntervalo.Size = new System.Drawing.Size(406, 77);
            this.gbRecIntervalo.TabIndex = 4;
            // gbRecIntervalo has no Text, so it draws a plain frame without a caption.
            this.gbRecIntervalo.TabStop = false;
            // 
            // txtRecNumFinal
            // 
            this.txtRecNumFinal.Location = new System.Drawing.Point(250, 40);
            // MaxLength 9 caps typed input at nine characters. An all-digit entry is therefore at
            // most 999,999,999, below Int32.MaxValue of 2,147,483,647, so it fits in an int. The
            // same limit applies to txtRecNumInicial.
            this.txtRecNumFinal.MaxLength = 9;
            this.txtRecNumFinal.Name = "txtRecNumFinal";
            this.txtRecNumFinal.Size = new System.Drawing.Size(75, 20);
            this.txtRecNumFinal.TabIndex = 7;
            this.txtRecNumFinal.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtRecNumFinal_KeyPress);
            // 
            // txtRecNumInicial
            // 
            this.txtRecNumInicial.Location = new System.Drawing.Point(91, 40);
            this.txtRecNumInicial.MaxLength = 9;
            this.txtRecNumInicial.Name = "txtRecNumInicial";
            this.txtRecNumInicial.Size = new System.Drawing.Size(75, 20);
            this.txtRecNumInicial.TabIndex = 6;
            this.txtRecNumInicial.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtRecNumInicial_KeyPress);
            // The start-number box handles two key events. KeyPress fires before the character is
            // inserted, so it sees the key but not the new Text. KeyUp fires after the key is
            // released, when Text already contains the change. WinForms raises them in the order
            // KeyDown, KeyPress, KeyUp.
            this.txtRecNumInicial.KeyUp += new System.Windows.Forms.KeyEventHandler(this.txtRecNumInicial_KeyUp);
            // 
            // label61
            // 
            this.label61.AutoSize = true;
            this.label61.Location = new System.Drawing.Point(172, 47);
            this.label61.Name = "label61";
            this.label61.Size = new System.Drawing.Size(72, 13);
            this.label61.TabIndex = 5;
            this.label61.Text = "Número Final:";
            // 
            // label60
            // 
            this.label60.AutoSize = true;
            this.label60.Location = new System.Drawing.Point(0, 47);
            this.label60.Name = "label60";
            this.label60.Size = new System.Drawing.Size(77, 13);
            this.label60.TabIndex = 4;
            this.label60.Text = "Número Inicial:";
            // 
            // cboRecTipoConsulta
            // 
            this.cboRecTipoConsulta.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboRecTipoConsulta.FormattingEnabled = true;
            // The list starts with an empty string, which gives an explicit blank choice. The
            // style is DropDownList, so only these three entries can be picked. No SelectedIndex
            // is set, so the box starts at -1.
            this.cboRecTipoConsulta.Items.AddRange(new object[] {
            "",
            "1. RV",
            "2. NFCe/CFe"});
            this.cboRecTipoConsulta.Location = new System.Drawing.Point(91, 14);
            this.cboRecTipoConsulta.Name = "cboRecTipoConsulta";
            this.cboRecTipoConsulta.Size = new System.Drawing.Size(114, 21);
            this.cboRecTipoConsulta.TabIndex = 3;
            // 
            // label59
            // 
            this.label59.AutoSize = true;
            this.label59.Location = new System.Drawing.Point(0, 18);
            this.label59.Name = "label59";
            this.label59.Size = new System.Drawing.Size(90, 13);
            this.label59.TabIndex = 2;
            this.label59.Text = "Tipo de Consulta:";
            // 
            // cboRecTipoArquivo
            // 
            this.cboRecTipoArquivo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboRecTipoArquivo.FormattingEnabled = true;
            // This combo has no empty entry. It still starts at index -1, showing blank. Once the
            // user picks a file type, the list offers no way back to blank.
            this.cboRecTipoArquivo.Items.AddRange(new object[] {
            "1. XML",
            "2. RV",
            "3. TF"});
            this.cboRecTipoArquivo.Location = new System.Drawing.Point(97, 16);
            this.cboRecTipoArquivo.Name = "cboRecTipoArquivo";
            this.cboRecTipoArquivo.Size = new System.Drawing.Size(122, 21);
            this.cboRecTipoArquivo.TabIndex = 1;
            // 
            // label58
            // 
            this.label58.AutoSize = true;
            this.label58.Location = new System.Drawing.Point(6, 24);
            this.label58.Name = "label58";
            this.label58.Size = new System.Drawing.Size(85, 13);
            this.label58.TabIndex = 0;
            this.label58.Text = "Tipo de Arquivo:";
            // 
            // label41
            // 
            this.label41.AutoSize = true;
            this.label41.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label41.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.label41.Location = new System.Drawing.Point(9, 16);
            this.label41.Name = "label41";
            this.label41.Size = new System.Drawing.Size(582, 26);
            this.label41.TabIndex = 56;
            // This label is two lines, split by \r\n, in bold dark red (192,0,0). Its fixed Size
            // of 582 by 26 fits two lines of 8.25 pt text.
            this.label41.Text = "ATENÇÃO!!!\r\nESSE PROCESSAMENTO NÃO IRÁ CORRIGIR DIVERGÊNCIA DE VALORES LOGCFE X LOGV" +
    "ENDA.";
            // 
            // grdProc
            // 
            this.grdProc.AllowUserToAddRows = false;
            // Users cannot add or delete rows, resize columns or resize rows. They can drag
            // columns into a new order. Dragging changes each column's DisplayIndex, not its
            // position in Columns, so code reading cells by column index still follows the
            // collection order.
            this.grdProc.AllowUserToDeleteRows = false;
            this.grdProc.AllowUserToOrderColumns = true;
            this.grdProc.AllowUserToResizeColumns = false;
            this.grdProc.AllowUserToResizeRows = false;
            this.grdProc.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            // In AutoSize mode, the header row takes its height from the header texts rather than
            // a fixed value.
            this.grdProc.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            // AddRange order sets the starting left-to-right order of the thirteen columns:
            // Status, Filial, Data Registro, Caixa, Serie, NFCe/CFe, RV, Data Processamento, then
            // ProcTipoProc, ProcProcessamento, TipoExec, CodRej and ProcSituacao.
            this.grdProc.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.ProcStatus,
            this.ProcFilial,
            this.ProcData,
            this.ProcCaixa,
            this.ProcSerie,
            this.ProcNFCe,
            this.ProcRV,
            this.dataProc,
            this.ProcTipoProc,
            this.ProcProcessamento,
            this.TipoExec,
            this.CodRej,
            this.ProcSituacao});
            // Through DefaultCellStyle, every cell gets left-middle alignment, a light-gray
            // background, cornflower-blue selection with the system highlight text colour, and no
            // wrapping, so long values stay on one line.
            dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle3.BackColor = System.Drawing.Color.LightGray;
            dataGridViewCellStyle3.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.CornflowerBlue;
            dataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.grdProc.DefaultCellStyle = dataGridViewCellStyle3;
            this.grdProc.Location = new System.Drawing.Point(0, 283);
            this.grdProc.Name = "grdProc";
            // With ReadOnly on the whole grid and row headers hidden, the grid only displays rows,
            // and the first data column starts at the grid's left edge.
            this.grdProc.ReadOnly = true;
            this.grdProc.RowHeadersVisible = false;
            // In DataGridView style inheritance, RowsDefaultCellStyle takes precedence over
            // DefaultCellStyle. Only Font is set here, and it is the same font, so every other
            // property still comes from dataGridViewCellStyle3.
            dataGridViewCellStyle4.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.grdProc.RowsDefaultCellStyle = dataGridViewCellStyle4;
            // The grid sits at (0,283) and is 1154 by 316, so it ends at y = 599 inside the 605 px
            // groupBox6. It is anchored on all four sides, so it absorbs all extra height when the
            // page grows, while panelProc above keeps its fixed 266 px.
            this.grdProc.Size = new System.Drawing.Size(1154, 316);
            this.grdProc.TabIndex = 33;
            //
            // ProcStatus
            // 
            this.ProcStatus.HeaderText = "Status";
            this.ProcStatus.Name = "ProcStatus";
            this.ProcStatus.ReadOnly = true;
            // Resizable is set explicitly to True rather than left NotSet. This column therefore
            // does not inherit the grid's AllowUserToResizeColumns = false and can still be
            // dragged wider. ProcCaixa below is set the same way.
            this.ProcStatus.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.ProcStatus.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic;
            this.ProcStatus.Width = 45;
            // 
            // ProcFilial
            // 
            this.ProcFilial.HeaderText = "Filial";
            this.ProcFilial.Name = "ProcFilial";
            this.ProcFilial.ReadOnly = true;
            this.ProcFilial.Width = 40;
            // 
            // ProcData
            // 
            this.ProcData.HeaderText = "Data Registro";
            this.ProcData.Name = "ProcData";
            this.ProcData.ReadOnly = true;
            this.ProcData.Width = 80;
            // 
            // ProcCaixa
            // 
            this.ProcCaixa.HeaderText = "Caixa";
            this.ProcCaixa.Name = "ProcCaixa";
            this.ProcCaixa.ReadOnly = true;
            this.ProcCaixa.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            // NotSortable means clicking the Caixa header does not sort the rows. The Status
            // column above is set to Automatic and does sort on a header click.
            this.ProcCaixa.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.ProcCaixa.Width = 40;
            // 
            // ProcSerie
            // 
            this.ProcSerie.HeaderText = "Serie";
            this.ProcSerie.Name = "ProcSerie";
            this.ProcSerie.ReadOnly = true;
            this.ProcSerie.Width = 40;
            // 
            // ProcNFCe
            // 
            this.ProcNFCe.HeaderText = "NFCe/CFe";
            this.ProcNFCe.Name = "ProcNFCe";
            this.ProcNFCe.ReadOnly = true;
            this.ProcNFCe.Width = 70;
            // 
            // ProcRV
            // 
            this.ProcRV.HeaderText = "RV";
            this.ProcRV.Name = "ProcRV";
            this.ProcRV.ReadOnly = true;
            this.ProcRV.Width = 50;
            // 
            // dataProc
            // 
            this.dataProc.HeaderText = "Data Processamento";
            this.dataProc.Name = "dataProc";
            this.dataProc.ReadOnly = true;
            // The first eight columns total 45 + 40 + 80 + 40 + 40 + 70 + 50 + 120 = 485 px of the
            // grid's 1154 px. The remaining five columns keep whatever widths they are given
            // elsewhere.
            this.dataProc.Width = 120;
        }

    }
}
