using System;
using System.Collections.Generic;
using System.Windows.Forms;
using CydeRo.Model;
using EvneNex;
using EvneNex.DB;

namespace CydeRo
{
    public partial class LiberacaoUsuario : Form
    {
        public int UserCode = 0;
        public int ReasonCode = 0;
        public LiberacaoUsuario()
        {
            InitializeComponent();
        }

        #region Variáveis Private


        private string SenhaValidar = "";
        private dynamic SenhaLinear;
        private List<EvneNex.Model.Usuario> Users = null;
        private List<EvneNex.Model.MotivoCancelamentoRV> Reasons = null;
#if DEBUG
        bool bDesenv = SystemInformation.ComputerName.ToLower().IndexOf("desenv") >= 0;
#else
        bool bDesenv = false;
#endif

        #endregion

        #region Variáveis Publicas

        public bool UserReleased { get; set; }
        public int Loja { get; set; }

        #endregion

        #region Eventos específicos
        private void btnConfirmar_Click(object sender, EventArgs e)
        {
            if (ValidatesData() && ValidatesPassword())
                   CloseWindows(true);

        }

        private void btnSair_Click(object sender, EventArgs e)
        {
            CloseWindows(false);
        }

        private void LiberacaoUsuario_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Escape)
                CloseWindows(false);

            if (e.KeyCode == Keys.Return)
            {
                this.ProcessTabKey(true);
                e.Handled = true;
            }
        }
        #endregion


        #region Metodos Private
        private void LiberacaoUsuario_Load(object sender, EventArgs e)
        {
            CarregaComponentes();
        }

        private void CarregaComponentes()
        {
            try
            {
                Users = EvneNex.Model.Usuario.Todos(0);
                cboUsuario.Items.Clear();

                foreach (var item in Users)
                    cboUsuario.Items.Add(new ClsItemData(item.Name + " - " + item.Abbreviation, item.Code));

                Reasons = EvneNex.Model.MotivoCancelamentoRV.Todos(0);

                cboMotivo.Items.Clear();
                cboMotivo.Enabled = Reasons.Count > 0;

                if (Reasons.Count > 0)
                {
                    foreach (var item in Reasons)
                        cboMotivo.Items.Add(new ClsItemData(item.Description, item.Code));
                }


                #region carrega senha licenca

                try
                {
                    SenhaLinear = Microsoft.VisualBasic.Interaction.CreateObject("LinearSeguranca.clsInicializa");

                    if (SenhaLinear != null && SenhaLinear.Licenca != null)
                    {
                        string DataInformada = DateTime.Now.ToString("dd-MM-yyyy");
                        SenhaValidar = SenhaLinear.SenhaLinear(SenhaLinear.Licenca, Convert.ToDateTime(DataInformada));
                    }
                }
                catch (Exception)
                {
                    SenhaValidar = "";
                }

                if (bDesenv)
                    txtSenha.Text = SenhaValidar;

                #endregion



            }
            catch (Exception Erro)
            {
                Util.CriarLog("Erro: " + Erro.Message, "LiberacaoUsuario", "CarregaComponentes", false, true, false, false);
            }
        }

        private bool ValidatesPassword()
        {
            if (bDesenv)
            {
                UserCode = 9999;
                return true;
            }

            int UsuarioCodigo = Convert.ToInt32(((ClsItemData)cboUsuario.SelectedItem).Valor);


            if (txtSenha.Text.Equals(SenhaValidar))
            {
                UserCode = UsuarioCodigo > 0 ? UsuarioCodigo : 9999;
                ReasonCode = cboMotivo.Enabled && cboMotivo.SelectedIndex > -1 ? Convert.ToInt32(((ClsItemData)cboMotivo.SelectedItem).Valor) : 0;
                return true;
            }

            //Verifica usuário sem cadastro
            if (!EvneNex.Model.Usuario.SenhaValida(UsuarioCodigo, txtSenha.Text))
            {
                MessageBox.Show("Senha inválida. Digite novamente.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
                cboUsuario.Focus();
                return false;
            }
            //Verifica se usuário está vinculado a um operador
            if (EvneNex.Model.Usuario.ValidaOperador(UsuarioCodigo) == 0)
            {
                MessageBox.Show("Usuário sem operador Vinculado no cadastro.\nAcesse DorvaTro e faça o vinculo em Utilitário > Usuários > Cadastro Usuário", Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
                cboUsuario.Focus();
                return false;
            }
            //Verifica se o operador vinculado tem acesso de cancelamento da venda
            if (EvneNex.Model.Usuario.ValidaOperador(UsuarioCodigo) == 1)
            {
                MessageBox.Show("Usuário sem acesso de Cancelamento da Venda.\nAcesse Dorvatro e faça a autorização Utilitários > PDV > Operador. \nVerifique a opção Cancelamento Cupom", Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
                cboUsuario.Focus();
                return false;
            }
            UserCode = UsuarioCodigo;
            ReasonCode = cboMotivo.Enabled && cboMotivo.SelectedIndex > -1 ? Convert.ToInt32(((ClsItemData)cboMotivo.SelectedItem).Valor) : 0;

            return true;
        }

        private void CloseWindows(bool value)
        {
            UserReleased = value;
            // Close, not Dispose: closing the dialog is what gives the panel under it back.
            Close();
        }

        private bool ValidatesData()
        {
            if (bDesenv)
                return true;

            int ObrigaMotivo = Convert.ToInt32(DBHelper.LerParametro("PDV_OBRIGAR_MOTIVO_CANCELAMENTO", true, Loja));

            if (cboUsuario.SelectedIndex == -1)
            {
                MessageBox.Show("selecione o usuário.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
                cboUsuario.Focus();
                return false;
            }

            if (txtSenha.Text == "")
            {
                MessageBox.Show("Digite a Senha.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
                txtSenha.Focus();
                return false;
            }
            else if (cboMotivo.Enabled && cboMotivo.SelectedIndex == -1)
            {

                var Result = DialogResult.No;
                if (ObrigaMotivo == 0)
                {
                    Result = MessageBox.Show(this, "Confirma o Cancelamento das NFCe's sem informar o motivo?", "Cancelamento de NFCe",
                        MessageBoxButtons.YesNo, MessageBoxIcon.Question);

                    if (Result == DialogResult.Yes)
                    {
                        int UsuarioCodigo = Convert.ToInt32(((ClsItemData)cboUsuario.SelectedItem).Valor);
                        string Txt = "Autorização do usuário " + UsuarioCodigo.ToString("000000") + " - " + cboUsuario.Text + " para cancelamento sem motivo definido.";
                        Util.CriarLog(Txt, "LiberacaoUsuario", "ValidatesData", false, false, false, false);
                        return true;
                    }
                }

                if (ObrigaMotivo == 1)
                {
                    MessageBox.Show("Selecione o Motivo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                cboMotivo.Focus();
                return false;
            }
            else
            {
                return true;
            }
        }

        private void txtSenha_MouseDown(object sender, MouseEventArgs e)
        {
            Util.SelecionaCampo(txtSenha);
        }

        private void txtSenha_Enter(object sender, EventArgs e)
        {
            Util.SelecionaCampo(txtSenha);
        }
        #endregion
    }
}
