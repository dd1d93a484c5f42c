namespace CydeRo
{
    partial class FrmPainel
    {
        private void button14_Click(object sender, global::System.EventArgs e)
        {
            object retorno = null;
            object falha = null;
            bool enviado = global::CydeRo.Model.clsGeralPainel.WsProcessarPendentes(ref retorno, ref falha, "XML_PROCESSAR_PROT_GED", "", 0);
            dynamic result = retorno;

            if (result != null && result.cStat != null)
            {
                this.txtResult.Text = "Não foi possível executar o comando.\nRetorno: " + result.cStat + " - " + result.xMotivo;
                global::System.Windows.Forms.MessageBox.Show("Não foi possível executar o comando.\nRetorno: " + result.cStat + " - " + result.xMotivo, "Painel CydeRo", global::System.Windows.Forms.MessageBoxButtons.OK, global::System.Windows.Forms.MessageBoxIcon.Asterisk);
            }
            else if (!enviado)
            {
                this.txtResult.Text = "Não foi possível executar o comando.";
                global::System.Windows.Forms.MessageBox.Show("Não foi possível executar o comando.", "Painel CydeRo", global::System.Windows.Forms.MessageBoxButtons.OK, global::System.Windows.Forms.MessageBoxIcon.Error);
            }
            else
            {
                global::System.Windows.Forms.MessageBox.Show("Um comando para execução do processamento de Pendentes GED, foi enviado ao Serviço CydeRo.", "Painel CydeRo", global::System.Windows.Forms.MessageBoxButtons.OK, global::System.Windows.Forms.MessageBoxIcon.Asterisk);
            }
        }
    }
}
