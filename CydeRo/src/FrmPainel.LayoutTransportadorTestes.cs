/*
 * Builds part of the FrmPainel window: the columns of the company-configuration grid, a
 * transporter settings page, a test page holding a grid of action buttons and three credential
 * fields, a timer, a tooltip, the status strip and two image grid columns, and then the form's own
 * size, icon, scaling and events. Each control gets its position, size, caption and starting
 * state, and its Click, CheckedChanged or cell events are subscribed to handler methods of the
 * same partial class. Child controls are added to their group boxes and tab pages, and the tab
 * control and status strip are added to the form. The closing block ends initialization and
 * resumes layout for containers across the whole form, so it has to run after every property above
 * has been set and before the form is shown.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using System.Xml.Serialization;

using System.Security.Principal;

using TaltaBex;
using ZenriVan;
using VelleTo;
using LinearTransportador;

namespace CydeRo
{
    public partial class FrmPainel : Form
    {
        #region CÓDIGO GERADO PELO SISTEMA, REFERENTE AOS COMPONENTES GRÁFICOS ADICIONADOS NO FORMULARIO
        /// <summary>
        /// Only assigns properties, adds children to containers and subscribes handlers; it reads
        /// no data and makes no decisions. Every handler is attached with +=, which adds another
        /// delegate, so calling this method a second time would attach each handler again and every
        /// click or check change would then run its handler twice.
        /// </summary>
        private void InitializeTransporterAndTestTabs()
        {
            // Used only near the end, to load the form icon stored under the key "$this.Icon". The
            // manager finds its resources through the FrmPainel type, so renaming that type or
            // that key would make the lookup fail.
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmPainel));
            // Built here so the Filial column below can center its cells; no other column in this
            // method is given this style.
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle5 = new System.Windows.Forms.DataGridViewCellStyle();
            this.grdConfigEmpresa.TabIndex = 1;
            // CellClick fires on the click itself, while CellValueChanged fires only once a new
            // value is committed to the cell. For checkbox cells the commit can come after the
            // click, so the two handlers can run at different moments for the same user action.
            this.grdConfigEmpresa.CellClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.grdConfigEmpresa_CellClick);
            this.grdConfigEmpresa.CellValueChanged += new System.Windows.Forms.DataGridViewCellEventHandler(this.grdConfigEmpresa_CellValueChanged);
            this.empID.HeaderText = "ID";
            this.empID.Name = "empID";
            // Hidden, yet still a column of every row, so each row's ID value stays readable
            // through this column's cells without being displayed.
            this.empID.Visible = false;

            // DataPropertyName ties the column to a source member named filial once the grid has a
            // data source; the column is read-only and 30 pixels wide, and its cells are centered
            // by the style built above.
            this.dataGridViewTextBoxColumn1.DataPropertyName = "filial";
            dataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            this.dataGridViewTextBoxColumn1.DefaultCellStyle = dataGridViewCellStyle5;
            this.dataGridViewTextBoxColumn1.HeaderText = "Filial";
            this.dataGridViewTextBoxColumn1.Name = "dataGridViewTextBoxColumn1";
            this.dataGridViewTextBoxColumn1.ReadOnly = true;
            this.dataGridViewTextBoxColumn1.Width = 30;

            // Fill gives this column all the width the other visible columns leave, so it grows
            // and shrinks with the grid. With sorting turned off, a click on its header leaves the
            // row order unchanged.
            this.dataGridViewTextBoxColumn2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.dataGridViewTextBoxColumn2.DataPropertyName = "rx";
            this.dataGridViewTextBoxColumn2.HeaderText = "RX";
            this.dataGridViewTextBoxColumn2.Name = "dataGridViewTextBoxColumn2";
            this.dataGridViewTextBoxColumn2.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // The page holds three controls: the Habilitado checkbox at the top, the settings
            // group box and the save button under it.
            this.pagLinearTransportador.Controls.Add(this.btnSalvarConfigTransportador);
            this.pagLinearTransportador.Controls.Add(this.gpbLinearTransportador);
            this.pagLinearTransportador.Controls.Add(this.chkTransportadorHabilitado);
            this.pagLinearTransportador.Location = new System.Drawing.Point(4, 22);
            this.pagLinearTransportador.Name = "pagLinearTransportador";
            this.pagLinearTransportador.Padding = new System.Windows.Forms.Padding(3);
            this.pagLinearTransportador.Size = new System.Drawing.Size(483, 229);
            this.pagLinearTransportador.TabIndex = 2;
            this.pagLinearTransportador.Text = "LinearTransportador";
            this.pagLinearTransportador.UseVisualStyleBackColor = true;
            // 
            // btnSalvarConfigTransportador
            // 
            this.btnSalvarConfigTransportador.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            // Top, Left and Right anchors keep the button's distance to both side edges of the
            // page, so it stretches as the page widens instead of staying 75 pixels wide. It
            // starts disabled, and nothing in this method enables it.
            this.btnSalvarConfigTransportador.Enabled = false;
            this.btnSalvarConfigTransportador.Location = new System.Drawing.Point(191, 158);
            this.btnSalvarConfigTransportador.Name = "btnSalvarConfigTransportador";
            this.btnSalvarConfigTransportador.Size = new System.Drawing.Size(75, 23);
            this.btnSalvarConfigTransportador.TabIndex = 5;
            this.btnSalvarConfigTransportador.Text = "Salvar";
            this.btnSalvarConfigTransportador.UseVisualStyleBackColor = true;
            // Save is the only Click handler on this page besides the button that opens the
            // transporter screen.
            this.btnSalvarConfigTransportador.Click += new System.EventHandler(this.btnSalvarConfigTransportador_Click);
            // 
            // gpbLinearTransportador
            // 
            this.gpbLinearTransportador.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            // Six children: the hidden restart warning, the grey hint line, the button that opens
            // the transporter screen, the identifier box with its caption, and the checkbox that
            // enables every checkout.
            this.gpbLinearTransportador.Controls.Add(this.lblReinicializacaoTransportador);
            this.gpbLinearTransportador.Controls.Add(this.label12);
            this.gpbLinearTransportador.Controls.Add(this.btnExibirTelaTransportador);
            this.gpbLinearTransportador.Controls.Add(this.txtIdentificadorTransp);
            this.gpbLinearTransportador.Controls.Add(this.label11);
            this.gpbLinearTransportador.Controls.Add(this.chkHabilitarTodosTransp);
            // While a group box is disabled, every child inside it reports itself disabled
            // whatever its own Enabled value is, so none of the six children can be used until
            // this becomes true.
            this.gpbLinearTransportador.Enabled = false;
            // The box runs from x 7 to 477 and from y 23 to 152 on a 483×229 page. That leaves 6
            // pixels to the right edge, and the save button at y 158 sits 6 pixels under the box's
            // bottom edge.
            this.gpbLinearTransportador.Location = new System.Drawing.Point(7, 23);
            this.gpbLinearTransportador.Name = "gpbLinearTransportador";
            this.gpbLinearTransportador.Size = new System.Drawing.Size(470, 129);
            this.gpbLinearTransportador.TabIndex = 6;
            this.gpbLinearTransportador.TabStop = false;
            // 
            // lblReinicializacaoTransportador
            // 
            this.lblReinicializacaoTransportador.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            // Anchored to the top and right only, so it keeps its 5-pixel gap to the box's right
            // edge (212 + 253 = 465 inside a 470-wide box) and moves rather than stretches when
            // the box widens. AutoSize can recompute its width from the text and the bold font.
            this.lblReinicializacaoTransportador.AutoSize = true;
            this.lblReinicializacaoTransportador.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblReinicializacaoTransportador.ForeColor = System.Drawing.Color.Red;
            this.lblReinicializacaoTransportador.Location = new System.Drawing.Point(212, 109);
            this.lblReinicializacaoTransportador.Name = "lblReinicializacaoTransportador";
            this.lblReinicializacaoTransportador.Size = new System.Drawing.Size(253, 13);
            this.lblReinicializacaoTransportador.TabIndex = 8;
            this.lblReinicializacaoTransportador.Text = "Reinicialização do LinearMonitor pendente!";
            this.lblReinicializacaoTransportador.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // Starts hidden; this method never sets Visible to true.
            this.lblReinicializacaoTransportador.Visible = false;
            // 
            // label12
            // 
            this.label12.AutoSize = true;
            // GrayText follows the system color scheme, so the hint's color changes with the
            // Windows color settings instead of staying fixed.
            this.label12.ForeColor = System.Drawing.SystemColors.GrayText;
            this.label12.Location = new System.Drawing.Point(26, 16);
            this.label12.Name = "label12";
            this.label12.Size = new System.Drawing.Size(414, 13);
            this.label12.TabIndex = 7;
            this.label12.Text = "Para que as alterações sejam aplicadas, o serviço LinearMonitor deverá ser reinici" +
    "ado.";
            // 
            // btnExibirTelaTransportador
            // 
            this.btnExibirTelaTransportador.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            // ImageAlign and TextImageRelation take effect only when the button has an Image, and
            // none is assigned in this method. The right edge is 281 + 159 = 440, 30 pixels inside
            // the 470-wide box, and the three anchors keep both side gaps as the box widens.
            this.btnExibirTelaTransportador.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.btnExibirTelaTransportador.Location = new System.Drawing.Point(281, 56);
            this.btnExibirTelaTransportador.Name = "btnExibirTelaTransportador";
            this.btnExibirTelaTransportador.Size = new System.Drawing.Size(159, 32);
            this.btnExibirTelaTransportador.TabIndex = 7;
            this.btnExibirTelaTransportador.Text = "Exibir Linear Transportador";
            this.btnExibirTelaTransportador.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnExibirTelaTransportador.UseVisualStyleBackColor = true;
            this.btnExibirTelaTransportador.Click += new System.EventHandler(this.btnExibirTelaTransportador_Click);
            // 
            // txtIdentificadorTransp
            // 
            this.txtIdentificadorTransp.Enabled = false;
            this.txtIdentificadorTransp.Location = new System.Drawing.Point(85, 45);
            this.txtIdentificadorTransp.Name = "txtIdentificadorTransp";
            this.txtIdentificadorTransp.Size = new System.Drawing.Size(140, 20);
            this.txtIdentificadorTransp.TabIndex = 1;
            // 
            // label11
            // 
            this.label11.AutoSize = true;
            // A label never receives focus itself and this caption has no mnemonic, so its
            // TabIndex plays no part in keyboard order.
            this.label11.Location = new System.Drawing.Point(11, 48);
            this.label11.Name = "label11";
            this.label11.Size = new System.Drawing.Size(68, 13);
            this.label11.TabIndex = 2;
            this.label11.Text = "Identificador:";
            // 
            // chkHabilitarTodosTransp
            // 
            this.chkHabilitarTodosTransp.AutoSize = true;
            this.chkHabilitarTodosTransp.Location = new System.Drawing.Point(14, 81);
            this.chkHabilitarTodosTransp.Name = "chkHabilitarTodosTransp";
            this.chkHabilitarTodosTransp.Size = new System.Drawing.Size(157, 17);
            this.chkHabilitarTodosTransp.TabIndex = 0;
            this.chkHabilitarTodosTransp.Text = "Habilitar em todos os caixas";
            this.chkHabilitarTodosTransp.UseVisualStyleBackColor = true;
            // CheckedChanged fires on every change of Checked, including changes made from code,
            // not only on user clicks.
            this.chkHabilitarTodosTransp.CheckedChanged += new System.EventHandler(this.chkHabilitarTodosTransp_CheckedChanged);
            // 
            // chkTransportadorHabilitado
            // 
            this.chkTransportadorHabilitado.AutoSize = true;
            // At y 9 it sits above the group box, whose top is at y 23, and is a direct child of
            // the page, so it remains usable while the box is disabled.
            this.chkTransportadorHabilitado.Location = new System.Drawing.Point(13, 9);
            this.chkTransportadorHabilitado.Name = "chkTransportadorHabilitado";
            this.chkTransportadorHabilitado.Size = new System.Drawing.Size(73, 17);
            this.chkTransportadorHabilitado.TabIndex = 5;
            this.chkTransportadorHabilitado.Text = "Habilitado";
            this.chkTransportadorHabilitado.UseVisualStyleBackColor = true;
            // Its handler is the only event on this page that fires while the group box is still
            // disabled.
            this.chkTransportadorHabilitado.CheckedChanged += new System.EventHandler(this.chkTransportadorHabilitado_CheckedChanged);
            // 
            // tbTestes
            // 
            this.tbTestes.Controls.Add(this.groupBox7);
            // The page is 1180×676 and holds a single group box with the test buttons and
            // credential fields.
            this.tbTestes.Location = new System.Drawing.Point(4, 22);
            this.tbTestes.Name = "tbTestes";
            this.tbTestes.Size = new System.Drawing.Size(1180, 676);
            this.tbTestes.TabIndex = 4;
            this.tbTestes.Text = "Teste Desenv";
            this.tbTestes.UseVisualStyleBackColor = true;
            // 
            // groupBox7
            // 
            this.groupBox7.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            // Buttons sit on a grid of 97×42 cells with 6-pixel gaps. The columns are at x = 6,
            // 109, 212, 315, 418, 521, 624, each 103 apart, and the rows are at y = 179, 227, 275,
            // 323, 371, 419, each 48 apart. For example btnExcluirCaixa at (212, 275) is the third
            // column of the third row; a new button keeps the pattern at x = 6 + 103·column and y
            // = 179 + 48·row, counting from zero.
            this.groupBox7.Controls.Add(this.btnLiquidaLote);
            this.groupBox7.Controls.Add(this.button13);
            this.groupBox7.Controls.Add(this.btnLiquidaCliente);
            this.groupBox7.Controls.Add(this.button11);
            this.groupBox7.Controls.Add(this.btnInfoTrans);
            this.groupBox7.Controls.Add(this.btnTransacaoEstorno);
            this.groupBox7.Controls.Add(this.btnPedidoCancelar);
            this.groupBox7.Controls.Add(this.btnConfirmarPedido);
            this.groupBox7.Controls.Add(this.btnInfoPedido);
            this.groupBox7.Controls.Add(this.btnIncluirPedido);
            this.groupBox7.Controls.Add(this.button7);
            this.groupBox7.Controls.Add(this.btnInfoCaixa);
            this.groupBox7.Controls.Add(this.button6);
            this.groupBox7.Controls.Add(this.btnQrCode);
            this.groupBox7.Controls.Add(this.btnExcluirCaixa);
            this.groupBox7.Controls.Add(this.btnEditarCaixa);
            this.groupBox7.Controls.Add(this.btnincluirCaixa);
            this.groupBox7.Controls.Add(this.btnConsultarLoja);
            this.groupBox7.Controls.Add(this.btnDelLoja);
            this.groupBox7.Controls.Add(this.btnTransfLoja);
            this.groupBox7.Controls.Add(this.btnEditarLoja);
            this.groupBox7.Controls.Add(this.btnIncluirLoja);
            this.groupBox7.Controls.Add(this.btnAtivarContrato);
            this.groupBox7.Controls.Add(this.groupBox9);
            this.groupBox7.Controls.Add(this.btnConsContrato);
            // Placed at (6, 3) and 1166 wide, the box ends at x 1172, 8 pixels inside the
            // 1180-wide page, and its Top, Left and Right anchors keep that margin when the page
            // is resized.
            this.groupBox7.Location = new System.Drawing.Point(6, 3);
            this.groupBox7.Name = "groupBox7";
            this.groupBox7.Size = new System.Drawing.Size(1166, 575);
            this.groupBox7.TabIndex = 0;
            this.groupBox7.TabStop = false;
            this.groupBox7.Text = "Testes Plataforma ITI";
            // 
            // btnLiquidaLote
            // 
            this.btnLiquidaLote.Location = new System.Drawing.Point(212, 419);
            this.btnLiquidaLote.Name = "btnLiquidaLote";
            this.btnLiquidaLote.Size = new System.Drawing.Size(97, 42);
            // 30 is the highest TabIndex in this box. Keyboard order runs row by row and left to
            // right: btnConsContrato (0) first, then the credentials group (7), then 8 through 30
            // up to this last button of the sixth row.
            this.btnLiquidaLote.TabIndex = 30;
            this.btnLiquidaLote.Text = "Liquidações Lote";
            this.btnLiquidaLote.UseVisualStyleBackColor = true;
            this.btnLiquidaLote.Click += new System.EventHandler(this.btnLiquidaLote_Click);
            // 
            // button13
            // 
            this.button13.Location = new System.Drawing.Point(109, 419);
            this.button13.Name = "button13";
            this.button13.Size = new System.Drawing.Size(97, 42);
            this.button13.TabIndex = 29;
            this.button13.Text = "Liquidações Contrato";
            this.button13.UseVisualStyleBackColor = true;
            // The handler is chosen only by this subscription, not by the button's name, so
            // renaming button13 leaves it wired to button13_Click_1.
            this.button13.Click += new System.EventHandler(this.button13_Click_1);
            // 
            // btnLiquidaCliente
            // 
            this.btnLiquidaCliente.Location = new System.Drawing.Point(6, 419);
            this.btnLiquidaCliente.Name = "btnLiquidaCliente";
            this.btnLiquidaCliente.Size = new System.Drawing.Size(97, 42);
            this.btnLiquidaCliente.TabIndex = 28;
            this.btnLiquidaCliente.Text = "Liquidações Cliente";
            this.btnLiquidaCliente.UseVisualStyleBackColor = true;
            this.btnLiquidaCliente.Click += new System.EventHandler(this.btnLiquidaCliente_Click);
            // 
            // button11
            // 
            this.button11.Location = new System.Drawing.Point(212, 371);
            this.button11.Name = "button11";
            this.button11.Size = new System.Drawing.Size(97, 42);
            this.button11.TabIndex = 27;
            this.button11.Text = "Info Transação";
            this.button11.UseVisualStyleBackColor = true;
            // The fifth row, at y 371, holds three transaction actions: reversal in column one,
            // the list query in column two and this one in column three.
            this.button11.Click += new System.EventHandler(this.button11_Click_1);
            // 
            // btnInfoTrans
            // 
            this.btnInfoTrans.Location = new System.Drawing.Point(109, 371);
            this.btnInfoTrans.Name = "btnInfoTrans";
            this.btnInfoTrans.Size = new System.Drawing.Size(97, 42);
            this.btnInfoTrans.TabIndex = 26;
            this.btnInfoTrans.Text = "Info Transações";
            this.btnInfoTrans.UseVisualStyleBackColor = true;
            this.btnInfoTrans.Click += new System.EventHandler(this.btnInfoTrans_Click);
            // 
            // btnTransacaoEstorno
            // 
            this.btnTransacaoEstorno.Location = new System.Drawing.Point(6, 371);
            this.btnTransacaoEstorno.Name = "btnTransacaoEstorno";
            this.btnTransacaoEstorno.Size = new System.Drawing.Size(97, 42);
            this.btnTransacaoEstorno.TabIndex = 25;
            this.btnTransacaoEstorno.Text = "Estornar Transacao";
            this.btnTransacaoEstorno.UseVisualStyleBackColor = true;
            this.btnTransacaoEstorno.Click += new System.EventHandler(this.btnTransacaoEstorno_Click);
            // 
            // btnPedidoCancelar
            // 
            this.btnPedidoCancelar.Location = new System.Drawing.Point(315, 323);
            this.btnPedidoCancelar.Name = "btnPedidoCancelar";
            this.btnPedidoCancelar.Size = new System.Drawing.Size(97, 42);
            this.btnPedidoCancelar.TabIndex = 24;
            this.btnPedidoCancelar.Text = "Cancelar Pedido";
            this.btnPedidoCancelar.UseVisualStyleBackColor = true;
            // The fourth row, at y 323, holds the four order actions in columns one to four;
            // cancelling is the last of them.
            this.btnPedidoCancelar.Click += new System.EventHandler(this.btnPedidoCancelar_Click);
            // 
            // btnConfirmarPedido
            // 
            this.btnConfirmarPedido.Location = new System.Drawing.Point(212, 323);
            this.btnConfirmarPedido.Name = "btnConfirmarPedido";
            this.btnConfirmarPedido.Size = new System.Drawing.Size(97, 42);
            this.btnConfirmarPedido.TabIndex = 23;
            this.btnConfirmarPedido.Text = "Confirmar Pedido";
            this.btnConfirmarPedido.UseVisualStyleBackColor = true;
            this.btnConfirmarPedido.Click += new System.EventHandler(this.btnConfirmarPedido_Click);
            // 
            // btnInfoPedido
            // 
            this.btnInfoPedido.Location = new System.Drawing.Point(109, 323);
            this.btnInfoPedido.Name = "btnInfoPedido";
            this.btnInfoPedido.Size = new System.Drawing.Size(97, 42);
            this.btnInfoPedido.TabIndex = 22;
            this.btnInfoPedido.Text = "Informação do Pedido";
            this.btnInfoPedido.UseVisualStyleBackColor = true;
            this.btnInfoPedido.Click += new System.EventHandler(this.btnInfoPedido_Click);
            // 
            // btnIncluirPedido
            // 
            this.btnIncluirPedido.Location = new System.Drawing.Point(6, 323);
            this.btnIncluirPedido.Name = "btnIncluirPedido";
            this.btnIncluirPedido.Size = new System.Drawing.Size(97, 42);
            this.btnIncluirPedido.TabIndex = 21;
            this.btnIncluirPedido.Text = "Incluir Pedido";
            this.btnIncluirPedido.UseVisualStyleBackColor = true;
            this.btnIncluirPedido.Click += new System.EventHandler(this.btnIncluirPedido_Click);
            // 
            // button7
            // 
            this.button7.Location = new System.Drawing.Point(624, 275);
            this.button7.Name = "button7";
            this.button7.Size = new System.Drawing.Size(97, 42);
            this.button7.TabIndex = 20;
            this.button7.Text = "Inf. Caixa Específico";
            this.button7.UseVisualStyleBackColor = true;
            // The rightmost button: 624 + 97 = 721 is the widest reach of the button grid, well
            // inside the 1166-wide group box.
            this.button7.Click += new System.EventHandler(this.button7_Click_1);
            // 
            // btnInfoCaixa
            // 
            this.btnInfoCaixa.Location = new System.Drawing.Point(521, 275);
            this.btnInfoCaixa.Name = "btnInfoCaixa";
            this.btnInfoCaixa.Size = new System.Drawing.Size(97, 42);
            this.btnInfoCaixa.TabIndex = 19;
            this.btnInfoCaixa.Text = "Inf. Caixa Específico";
            this.btnInfoCaixa.UseVisualStyleBackColor = true;
            // The third row, at y 275, is the only row that uses all seven columns.
            this.btnInfoCaixa.Click += new System.EventHandler(this.btnInfoCaixa_Click);
            // 
            // button6
            // 
            this.button6.Location = new System.Drawing.Point(418, 275);
            this.button6.Name = "button6";
            this.button6.Size = new System.Drawing.Size(97, 42);
            this.button6.TabIndex = 18;
            this.button6.Text = "Informação Caixas";
            this.button6.UseVisualStyleBackColor = true;
            // Wired to button6_Click_2; as with the other buttons, the handler name comes from
            // this line and not from the control's name.
            this.button6.Click += new System.EventHandler(this.button6_Click_2);
            // 
            // btnQrCode
            // 
            this.btnQrCode.Location = new System.Drawing.Point(315, 275);
            this.btnQrCode.Name = "btnQrCode";
            this.btnQrCode.Size = new System.Drawing.Size(97, 42);
            this.btnQrCode.TabIndex = 17;
            this.btnQrCode.Text = "Gerar QrCode Caixa";
            this.btnQrCode.UseVisualStyleBackColor = true;
            this.btnQrCode.Click += new System.EventHandler(this.btnQrCode_Click);
            // 
            // btnExcluirCaixa
            // 
            this.btnExcluirCaixa.Location = new System.Drawing.Point(212, 275);
            this.btnExcluirCaixa.Name = "btnExcluirCaixa";
            this.btnExcluirCaixa.Size = new System.Drawing.Size(97, 42);
            this.btnExcluirCaixa.TabIndex = 16;
            this.btnExcluirCaixa.Text = "Excluir Caixa";
            this.btnExcluirCaixa.UseVisualStyleBackColor = true;
            this.btnExcluirCaixa.Click += new System.EventHandler(this.btnExcluirCaixa_Click);
            // 
            // btnEditarCaixa
            // 
            this.btnEditarCaixa.Location = new System.Drawing.Point(109, 275);
            this.btnEditarCaixa.Name = "btnEditarCaixa";
            this.btnEditarCaixa.Size = new System.Drawing.Size(97, 42);
            this.btnEditarCaixa.TabIndex = 15;
            this.btnEditarCaixa.Text = "Editar Caixa";
            this.btnEditarCaixa.UseVisualStyleBackColor = true;
            this.btnEditarCaixa.Click += new System.EventHandler(this.btnEditarCaixa_Click);
            // 
            // btnincluirCaixa
            // 
            this.btnincluirCaixa.Location = new System.Drawing.Point(6, 275);
            this.btnincluirCaixa.Name = "btnincluirCaixa";
            this.btnincluirCaixa.Size = new System.Drawing.Size(97, 42);
            this.btnincluirCaixa.TabIndex = 14;
            this.btnincluirCaixa.Text = "Incluir Caixa";
            this.btnincluirCaixa.UseVisualStyleBackColor = true;
            // The field, the Name string and the handler all spell btnincluirCaixa with a
            // lowercase i, so a rename has to change all three together.
            this.btnincluirCaixa.Click += new System.EventHandler(this.btnincluirCaixa_Click);
            // 
            // btnConsultarLoja
            // 
            this.btnConsultarLoja.Location = new System.Drawing.Point(418, 227);
            this.btnConsultarLoja.Name = "btnConsultarLoja";
            this.btnConsultarLoja.Size = new System.Drawing.Size(97, 42);
            this.btnConsultarLoja.TabIndex = 13;
            this.btnConsultarLoja.Text = "Consultar Lojas";
            this.btnConsultarLoja.UseVisualStyleBackColor = true;
            // The store row, at y 227, fills columns one to five, and this query is its last
            // button.
            this.btnConsultarLoja.Click += new System.EventHandler(this.btnConsultarLoja_Click);
            // 
            // btnDelLoja
            // 
            this.btnDelLoja.Location = new System.Drawing.Point(315, 227);
            this.btnDelLoja.Name = "btnDelLoja";
            this.btnDelLoja.Size = new System.Drawing.Size(97, 42);
            this.btnDelLoja.TabIndex = 12;
            this.btnDelLoja.Text = "Excluir Loja";
            this.btnDelLoja.UseVisualStyleBackColor = true;
            this.btnDelLoja.Click += new System.EventHandler(this.btnDelLoja_Click);
            // 
            // btnTransfLoja
            // 
            this.btnTransfLoja.Location = new System.Drawing.Point(212, 227);
            this.btnTransfLoja.Name = "btnTransfLoja";
            this.btnTransfLoja.Size = new System.Drawing.Size(97, 42);
            this.btnTransfLoja.TabIndex = 11;
            this.btnTransfLoja.Text = "Transferir Loja";
            this.btnTransfLoja.UseVisualStyleBackColor = true;
            this.btnTransfLoja.Click += new System.EventHandler(this.btnTransfLoja_Click);
            // 
            // btnEditarLoja
            // 
            this.btnEditarLoja.Location = new System.Drawing.Point(109, 227);
            this.btnEditarLoja.Name = "btnEditarLoja";
            this.btnEditarLoja.Size = new System.Drawing.Size(97, 42);
            this.btnEditarLoja.TabIndex = 10;
            this.btnEditarLoja.Text = "Editar Loja";
            this.btnEditarLoja.UseVisualStyleBackColor = true;
            this.btnEditarLoja.Click += new System.EventHandler(this.btnEditarLoja_Click);
            // 
            // btnIncluirLoja
            // 
            this.btnIncluirLoja.Location = new System.Drawing.Point(6, 227);
            this.btnIncluirLoja.Name = "btnIncluirLoja";
            this.btnIncluirLoja.Size = new System.Drawing.Size(97, 42);
            this.btnIncluirLoja.TabIndex = 9;
            this.btnIncluirLoja.Text = "Incluir Loja";
            this.btnIncluirLoja.UseVisualStyleBackColor = true;
            this.btnIncluirLoja.Click += new System.EventHandler(this.btnIncluirLoja_Click);
            // 
            // btnAtivarContrato
            // 
            this.btnAtivarContrato.Location = new System.Drawing.Point(109, 179);
            this.btnAtivarContrato.Name = "btnAtivarContrato";
            this.btnAtivarContrato.Size = new System.Drawing.Size(97, 42);
            this.btnAtivarContrato.TabIndex = 8;
            this.btnAtivarContrato.Text = "Consultar Contrato";
            this.btnAtivarContrato.UseVisualStyleBackColor = true;
            // Second column of the first button row, beside btnConsContrato and 6 pixels below the
            // credentials group.
            this.btnAtivarContrato.Click += new System.EventHandler(this.btnAtivarContrato_Click);
            // 
            // groupBox9
            // 
            this.groupBox9.Controls.Add(this.txtClient_id);
            this.groupBox9.Controls.Add(this.label55);
            this.groupBox9.Controls.Add(this.txtApiKey);
            this.groupBox9.Controls.Add(this.txtClient_secret);
            this.groupBox9.Controls.Add(this.label53);
            this.groupBox9.Controls.Add(this.label54);
            // The group covers x 6 to 366 and y 19 to 173 (19 + 154), ending 6 pixels above the
            // first button row at y 179. Inside it three 332-wide text boxes stack at y 34, 72 and
            // 115, each under its caption label.
            this.groupBox9.Location = new System.Drawing.Point(6, 19);
            this.groupBox9.Name = "groupBox9";
            this.groupBox9.Size = new System.Drawing.Size(360, 154);
            this.groupBox9.TabIndex = 7;
            this.groupBox9.TabStop = false;
            this.groupBox9.Text = "Credenciais";
            // 
            // txtClient_id
            // 
            this.txtClient_id.Location = new System.Drawing.Point(12, 72);
            this.txtClient_id.Name = "txtClient_id";
            this.txtClient_id.Size = new System.Drawing.Size(332, 20);
            // The text boxes hold TabIndex 1, 3 and 5 and the labels 2, 4 and 6. Because labels
            // never take focus, Tab moves ApiKey → client_id → client_secret inside the group.
            this.txtClient_id.TabIndex = 3;
            this.txtClient_id.Text = "YOUR_CLIENT_ID";
            // 
            // label55
            // 
            this.label55.AutoSize = true;
            this.label55.Location = new System.Drawing.Point(9, 99);
            this.label55.Name = "label55";
            this.label55.Size = new System.Drawing.Size(67, 13);
            this.label55.TabIndex = 6;
            this.label55.Text = "client_secret";
            // 
            // txtApiKey
            // 
            this.txtApiKey.Location = new System.Drawing.Point(12, 34);
            this.txtApiKey.Name = "txtApiKey";
            this.txtApiKey.Size = new System.Drawing.Size(332, 20);
            this.txtApiKey.TabIndex = 1;
            this.txtApiKey.Text = "YOUR_API_KEY";
            // 
            // txtClient_secret
            // 
            this.txtClient_secret.Location = new System.Drawing.Point(12, 115);
            this.txtClient_secret.Name = "txtClient_secret";
            this.txtClient_secret.Size = new System.Drawing.Size(332, 20);
            this.txtClient_secret.TabIndex = 5;
            this.txtClient_secret.Text = "YOUR_CLIENT_SECRET";
            // 
            // label53
            // 
            this.label53.AutoSize = true;
            this.label53.Location = new System.Drawing.Point(9, 18);
            this.label53.Name = "label53";
            this.label53.Size = new System.Drawing.Size(40, 13);
            this.label53.TabIndex = 2;
            this.label53.Text = "ApiKey";
            // 
            // label54
            // 
            this.label54.AutoSize = true;
            // Sits at y 56, between the ApiKey box (ends at y 54) and the client_id box (starts at
            // y 72).
            this.label54.Location = new System.Drawing.Point(9, 56);
            this.label54.Name = "label54";
            this.label54.Size = new System.Drawing.Size(46, 13);
            this.label54.TabIndex = 4;
            this.label54.Text = "client_id";
            // 
            // btnConsContrato
            // 
            this.btnConsContrato.Location = new System.Drawing.Point(6, 179);
            this.btnConsContrato.Name = "btnConsContrato";
            this.btnConsContrato.Size = new System.Drawing.Size(97, 42);
            // TabIndex 0 puts this button first in the group's keyboard order, ahead of the
            // credential fields, even though it is drawn below them.
            this.btnConsContrato.TabIndex = 0;
            this.btnConsContrato.Text = "Consultar Contrato";
            this.btnConsContrato.UseVisualStyleBackColor = true;
            this.btnConsContrato.Click += new System.EventHandler(this.btnConsContrato_Click);
            // 
            // ThrTimer
            // 
            this.ThrTimer.Interval = 10000;
            this.ThrTimer.Tick += new System.EventHandler(this.ThrTimer_Tick);
            // 
            // tp
            // 
            this.tp.AutoPopDelay = 15000;
            this.tp.BackColor = System.Drawing.Color.LemonChiffon;
            this.tp.InitialDelay = 500;
            this.tp.IsBalloon = true;
            this.tp.ReshowDelay = 100;
            // ShowAlways lets tips appear even while the form is not the active window. Balloon
            // style, the warning icon and the title apply to every tip this component shows, and
            // no control is given a tip in this method.
            this.tp.ShowAlways = true;
            this.tp.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Warning;
            this.tp.ToolTipTitle = "WSLinear";
            // 
            // toolStripStatusLabel2
            // 
            this.toolStripStatusLabel2.Name = "toolStripStatusLabel2";
            // Zero width and no text, so it takes up no visible space between the service label
            // and the database label.
            this.toolStripStatusLabel2.Size = new System.Drawing.Size(0, 17);
            // 
            // statusStrip1
            // 
            this.statusStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.lblServicoWS,
            this.toolStripStatusLabel2,
            this.Status_WSLinearArqs,
            this.tsProcContPend});
            // Top at 707 plus height 22 reaches 729, the client height set for the form below, so
            // the strip sits flush with the bottom edge.
            this.statusStrip1.Location = new System.Drawing.Point(0, 707);
            this.statusStrip1.Name = "statusStrip1";
            this.statusStrip1.Size = new System.Drawing.Size(1190, 22);
            this.statusStrip1.TabIndex = 2;
            this.statusStrip1.Text = "statusStrip1";
            // 
            // lblServicoWS
            // 
            this.lblServicoWS.Image = global::CydeRo.Properties.Resources.Red_Button_WSLineararqs;
            this.lblServicoWS.Margin = new System.Windows.Forms.Padding(2);
            this.lblServicoWS.Name = "lblServicoWS";
            this.lblServicoWS.Size = new System.Drawing.Size(113, 18);
            this.lblServicoWS.Text = "Serviço WSLinear";
            // 
            // Status_WSLinearArqs
            // 
            this.Status_WSLinearArqs.Image = global::CydeRo.Properties.Resources.Green_Button_WSLineararqs;
            this.Status_WSLinearArqs.Name = "Status_WSLinearArqs";
            this.Status_WSLinearArqs.Size = new System.Drawing.Size(101, 17);
            this.Status_WSLinearArqs.Text = "BD Retaguarda";
            // 
            // tsProcContPend
            // 
            this.tsProcContPend.Image = global::CydeRo.Properties.Resources.Red_Button_WSLineararqs;
            this.tsProcContPend.Name = "tsProcContPend";
            this.tsProcContPend.Size = new System.Drawing.Size(161, 17);
            this.tsProcContPend.Text = "Processando CONT/PEND";
            //
            // dataGridViewImageColumn1
            //
            this.dataGridViewImageColumn1.HeaderText = "Documentos";
            // Stretch scales the image to fill each 30-pixel cell. With Resizable set to False the
            // user cannot drag the width, so the stretched image keeps that size.
            this.dataGridViewImageColumn1.Image = global::CydeRo.Properties.Resources.nocloud;
            this.dataGridViewImageColumn1.ImageLayout = System.Windows.Forms.DataGridViewImageCellLayout.Stretch;
            this.dataGridViewImageColumn1.Name = "dataGridViewImageColumn1";
            this.dataGridViewImageColumn1.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            this.dataGridViewImageColumn1.Width = 30;
            //
            // dataGridViewImageColumn2
            //
            this.dataGridViewImageColumn2.HeaderText = "RX";
            // The column's Image is what cells with no value of their own display. The column is
            // read-only and 35 pixels wide, and its header can be clicked to sort.
            this.dataGridViewImageColumn2.Image = global::CydeRo.Properties.Resources.checkbox_uncheck_10645201;
            this.dataGridViewImageColumn2.Name = "dataGridViewImageColumn2";
            this.dataGridViewImageColumn2.ReadOnly = true;
            this.dataGridViewImageColumn2.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.dataGridViewImageColumn2.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic;
            this.dataGridViewImageColumn2.Width = 35;
            // 
            // FrmPainel
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(1190, 729);
            this.Controls.Add(this.tbPages);
            this.Controls.Add(this.statusStrip1);
            // Loaded through the resource manager created at the top of this method, by key.
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "FrmPainel";
            // The form opens maximized, so the 1190×729 client size and the centred start position
            // describe the window only once it is restored to normal.
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Painel de Monitoramento WSLinear";
            this.WindowState = System.Windows.Forms.FormWindowState.Maximized;
            // Load runs before the form is first shown, after this layout is complete. ResizeEnd
            // fires when the user finishes dragging a move or resize, while ClientSizeChanged also
            // fires on maximize, restore and size changes made from code.
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.FrmPainel_FormClosed);
            this.Load += new System.EventHandler(this.FrmPainel_Load);
            this.ResizeEnd += new System.EventHandler(this.FrmPainel_ResizeEnd);
            this.ClientSizeChanged += new System.EventHandler(this.FrmPainel_ClientSizeChanged);
            // From here on each container's layout is resumed and each ISupportInitialize control
            // ends its initialization. ResumeLayout(false) lifts the suspension without laying the
            // container out at once; the PerformLayout that follows in many pairs then lays it out
            // one time with all its children already present.
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.ptbLinearTransportador)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pctWarningGeneric)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pctAlertaCont)).EndInit();
            this.grpNavigator.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.DtgMonitor)).EndInit();
            this.ctxMenuDtg.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pctAlerta)).EndInit();
            this.tsMenu.ResumeLayout(false);
            this.tsMenu.PerformLayout();
            this.grpFiltros.ResumeLayout(false);
            this.grpFiltros.PerformLayout();
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.tbPages.ResumeLayout(false);
            this.tabDadosNFCe.ResumeLayout(false);
            this.tabGerente.ResumeLayout(false);
            this.tabNFCe.ResumeLayout(false);
            this.tbInutilizacao.ResumeLayout(false);
            this.gbExpXMLInutilizacao.ResumeLayout(false);
            this.gbExpXMLInutilizacao.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgExportInut)).EndInit();
            this.grpSaltos.ResumeLayout(false);
            this.grpSaltos.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dtgSaltos)).EndInit();
            this.tbExportacao.ResumeLayout(false);
            this.gpExportacaoXML.ResumeLayout(false);
            this.gbFiltroExportacaoXML.ResumeLayout(false);
            this.gbFiltroExportacaoXML.PerformLayout();
            this.gbFiltrosExtrasExp.ResumeLayout(false);
            this.gbFiltrosExtrasExp.PerformLayout();
            this.panelExportXML.ResumeLayout(false);
            this.panelExportXML.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dtgExportacaoXML)).EndInit();
            this.grbNavegacaoExp.ResumeLayout(false);
            this.tabCaixas.ResumeLayout(false);
            this.tabCaixas.PerformLayout();
            this.tbGraphs.ResumeLayout(false);
            this.PanelAnalitico.ResumeLayout(false);
            this.tabPainelAnalitico.ResumeLayout(false);
            this.tabPage1.ResumeLayout(false);
            this.tabPage1.PerformLayout();
            this.tableLayoutPanel1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.grafWSStatus)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.grafWSTipos)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.grafWSRejeicao)).EndInit();
            this.tabPage2.ResumeLayout(false);
            this.tableLayoutPanel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.grafWSFaixaHora)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.grafVendasFilial)).EndInit();
            this.groupBox11.ResumeLayout(false);
            this.groupBox11.PerformLayout();
            this.tabSG.ResumeLayout(false);
            this.grdMonitorSG.ResumeLayout(false);
            this.grpFiltroIntegracao.ResumeLayout(false);
            this.grpFiltroIntegracao.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dtgIntegracao)).EndInit();
            this.tabADM.ResumeLayout(false);
            this.tbUtil.ResumeLayout(false);
            this.chkProcDivergencia.ResumeLayout(false);
            this.groupBox10.ResumeLayout(false);
            this.groupBox10.PerformLayout();
            this.groupBox6.ResumeLayout(false);
            this.groupBox6.PerformLayout();
            this.panelProc.ResumeLayout(false);
            this.panelProc.PerformLayout();
            this.gbProcRegistros.ResumeLayout(false);
            this.gbProcRegistros.PerformLayout();
            this.gbSalvarLogs.ResumeLayout(false);
            this.gbSalvarLogs.PerformLayout();
            this.gbPesquisa.ResumeLayout(false);
            this.gbPesquisa.PerformLayout();
            this.groupBox8.ResumeLayout(false);
            this.groupBox8.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picAtivadoEngrenagem)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picDesativadoEngrenagem)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picDesativado)).EndInit();
            this.gbFiltros.ResumeLayout(false);
            this.gbFiltros.PerformLayout();
            this.gbRecriarArquivos.ResumeLayout(false);
            this.gbRecriarArquivos.PerformLayout();
            this.gbRecIntervalo.ResumeLayout(false);
            this.gbRecIntervalo.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.grdProc)).EndInit();
            this.tbManutTrib.ResumeLayout(false);
            this.grdManut.ResumeLayout(false);
            this.grdManut.PerformLayout();
            this.grdAtu.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.DtgItens)).EndInit();
            this.tbXMLFaltante.ResumeLayout(false);
            this.groupBox4.ResumeLayout(false);
            this.groupBox4.PerformLayout();
            this.grpInut.ResumeLayout(false);
            this.grpInut.PerformLayout();
            this.grpdataInut.ResumeLayout(false);
            this.grpdataInut.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dtgLoteChaves)).EndInit();
            this.tbProcessamentos.ResumeLayout(false);
            this.panelProcessamentos.ResumeLayout(false);
            this.gbProcessamentos.ResumeLayout(false);
            this.gbProcessamentos.PerformLayout();
            this.gbProcData.ResumeLayout(false);
            this.gbProcData.PerformLayout();
            this.tbImportacaoColetor.ResumeLayout(false);
            this.panelDevolucaoRegistros.ResumeLayout(false);
            this.panelDevolucaoRegistros.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgImportacaoColetor)).EndInit();
            this.gbDevolucaoFiltros.ResumeLayout(false);
            this.gbDevolucaoFiltros.PerformLayout();
            this.tabConfig.ResumeLayout(false);
            this.tabConfig.PerformLayout();
            this.grpLegendas.ResumeLayout(false);
            this.grpValidade.ResumeLayout(false);
            this.grpCSC.ResumeLayout(false);
            this.grdFiliais.ResumeLayout(false);
            this.grdFiliais.PerformLayout();
            this.grpCertificados.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.grdCerts)).EndInit();
            this.groupBox5.ResumeLayout(false);
            this.groupBox5.PerformLayout();
            this.groupBox2.ResumeLayout(false);
            this.tabConfiguracao.ResumeLayout(false);
            this.tabConfigGeral.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.DtgInfo)).EndInit();
            this.tabConfigEmpresa.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.grdConfigEmpresa)).EndInit();
            // The transporter page and its group box are resumed with PerformLayout, so the
            // anchors set above are applied against their final sizes.
            this.pagLinearTransportador.ResumeLayout(false);
            this.pagLinearTransportador.PerformLayout();
            this.gpbLinearTransportador.ResumeLayout(false);
            this.gpbLinearTransportador.PerformLayout();
            // tbTestes, groupBox7 and groupBox9 are resumed from the outside in; only groupBox9
            // also runs PerformLayout.
            this.tbTestes.ResumeLayout(false);
            this.groupBox7.ResumeLayout(false);
            this.groupBox9.ResumeLayout(false);
            this.groupBox9.PerformLayout();
            // The strip is laid out once all four status items are added, so their sizes and the
            // zero-width spacer are placed together.
            this.statusStrip1.ResumeLayout(false);
            this.statusStrip1.PerformLayout();
            // The form itself is resumed last, after every container, so its single PerformLayout
            // places tbPages and statusStrip1 with all nested layout already settled.
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion
    }
}
