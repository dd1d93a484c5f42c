/*
 * Maps a row of kaizen_diferenca_expedicao, keyed by codigo, through BaseModel. Through
 * ITransferenciaPerda it exposes Expedicao_Empresa as the company and Data_Lancamento as the
 * transfer date, so it can be handled like a transfer or loss. Gravar assigns the next codigo,
 * maps the fields and saves, then copies Codigo into Id. Atualizar copies Codigo into Id before it
 * saves. AlimentaValoresCorrentes keeps a snapshot of the mapped values in camposCorrentes.
 */
using System;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using MideZo.Interfaces.Wms;
using MideZo.Interfaces.IntegracaoKaizen;

namespace MideZo.Model.IntegracaoKaizen
{
    public class KaizenDiferencaExpedicao : BaseModel, IKaizenEntidade, ITransferenciaPerda
    {
        private const string NOME_TABELA = "kaizen_diferenca_expedicao";

        public KaizenDiferencaExpedicao()
        {
            this.NomeCampoId = "codigo";
            this.NomeTabela = NOME_TABELA;
            this.IdAutoIncrement = true;
        }

        public int Codigo { get; set; }
        public int Expedicao_Numero { get; set; }
        public int Expedicao_Empresa { get; set; }
        public string Codigo_Barra { get; set; }
        public int Cod_Motivo { get; set; }
        public decimal Qtde { get; set; }
        public DateTime Data_Lancamento { get; set; }
        public int Us_Cod { get; set; }
        public int Cc_Cod { get; set; }
        public int Status { get; set; }
        public DateTime? Data_Processamento { get; set; }
        public int Cod_Pedido_Residual { get; set; }
        public int Cod_TransfProd { get; set; }

        /// <summary>
        /// A read-only alias for Expedicao_Empresa. It has no column of its own in MapearCampos.
        /// </summary>
        public int Cod_Empresa
        {
            get { return this.Expedicao_Empresa; }
        }

        /// <summary>
        /// Explicit implementation, so this date is visible only through an ITransferenciaPerda
        /// reference. It always returns Data_Lancamento.
        /// </summary>
        DateTime ITransferenciaPerda.Data_Transferencia
        {
            get { return this.Data_Lancamento; }
        }

        public void Gravar()
        {
            // Codigo is set before mapping so that the new key is among the saved fields. Id is
            // brought into line with Codigo only after Salvar returns.
            this.Codigo = (int)Util.ProximoCodigo(this.NomeTabela, this.NomeCampoId);
            this.campos = this.MapearCampos();
            base.Salvar(this);
            this.Id = this.Codigo;
        }

        public void Atualizar(string criterio = "")
        {
            this.campos = this.MapearCampos();
            // Unlike in Gravar, Id is set from Codigo before Salvar runs.
            this.Id = this.Codigo;

            base.Salvar(this, criterio);
        }

        public void AlimentaValoresCorrentes()
        {
            this.camposCorrentes.Clear();
            this.camposCorrentes = this.MapearCampos();
        }

        /// <summary>
        /// Lists every stored column. The aliases Cod_Empresa and Data_Transferencia do not appear.
        /// A null Data_Processamento is passed to Campo as null.
        /// </summary>
        private System.Collections.Generic.List<Campo> MapearCampos()
        {
            return new System.Collections.Generic.List<Campo>()
            {
                new Campo("codigo", this.Codigo, "Integer"),
                new Campo("expedicao_numero", this.Expedicao_Numero, "Integer"),
                new Campo("expedicao_empresa", this.Expedicao_Empresa, "Integer"),
                new Campo("codigo_barra", this.Codigo_Barra, "String"),
                new Campo("cod_motivo", this.Cod_Motivo, "Integer"),
                new Campo("qtde", this.Qtde, "Decimal"),
                new Campo("data_lancamento", this.Data_Lancamento, "DateTime"),
                new Campo("us_cod", this.Us_Cod, "Integer"),
                new Campo("cc_cod", this.Cc_Cod, "Integer"),
                new Campo("status", this.Status, "Integer"),
                new Campo("data_processamento", this.Data_Processamento, "DateTime"),
                new Campo("cod_pedido_residual", this.Cod_Pedido_Residual, "Integer"),
                new Campo("cod_transfprod", this.Cod_TransfProd, "Integer")
            };
        }

        /// <summary>
        /// Explicit implementation that returns the inherited NomeTabela set in the constructor,
        /// which is kaizen_diferenca_expedicao.
        /// </summary>
        string IKaizenEntidade.NomeTabela
        {
            get { return NomeTabela; }
        }
    }
}
