/*
 * Maps a row of kaizen_expedicao, whose key column is cod_expedicao and is filled from Codigo,
 * through BaseModel for the Kaizen integration. Gravar takes the next key from Util.ProximoCodigo,
 * maps the fields and saves, then copies Codigo into Id. Atualizar syncs Id first and then saves
 * with an optional criterion. AlimentaValoresCorrentes refreshes camposCorrentes from the current
 * values.
 */
using System;
using System.Collections.Generic;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using MideZo.Interfaces.IntegracaoKaizen;

namespace MideZo.Model.IntegracaoKaizen
{
    public class KaizenExpedicao : BaseModel, IKaizenEntidade
    {
        private const string NOME_TABELA = "kaizen_expedicao";

        public KaizenExpedicao()
        {
            this.NomeCampoId = "cod_expedicao";
            this.NomeTabela = NOME_TABELA;
            // Set to false here, while the other Kaizen entities set it to true. Either way,
            // Gravar supplies the key itself.
            this.IdAutoIncrement = false;
        }

        public int Codigo { get; set; }
        public int Cod_Empresa { get; set; }
        public int Pedido_Numero { get; set; }
        public int Pedido_Empresa { get; set; }
        public int Finalizado { get; set; }
        public int Us_Cod { get; set; }
        public int Excluido { get; set; }
        public DateTime? Data_Processamento { get; set; }

        public void Gravar()
        {
            // The key must be in Codigo before MapearCampos copies it into the cod_expedicao
            // field.
            this.Codigo = (int)Util.ProximoCodigo(this.NomeTabela, this.NomeCampoId);
            this.campos = this.MapearCampos();
            base.Salvar(this);
            this.Id = this.Codigo;
        }

        public void Atualizar(string criterio = "")
        {
            this.campos = this.MapearCampos();
            // Id is taken from Codigo before saving, so an object loaded with only Codigo set
            // still carries its key into Salvar.
            this.Id = this.Codigo;

            base.Salvar(this, criterio);
        }

        public void AlimentaValoresCorrentes()
        {
            this.camposCorrentes.Clear();
            this.camposCorrentes = this.MapearCampos();
        }

        /// <summary>
        /// Codigo is stored under cod_expedicao, the column named in NomeCampoId. The remaining
        /// properties map one-to-one to their snake_case columns.
        /// </summary>
        private System.Collections.Generic.List<Campo> MapearCampos()
        {
            return new System.Collections.Generic.List<Campo>()
            {
                new Campo("cod_expedicao", this.Codigo, "Integer"),
                new Campo("cod_empresa", this.Cod_Empresa, "Integer"),
                new Campo("pedido_numero", this.Pedido_Numero, "Integer"),
                new Campo("pedido_empresa", this.Pedido_Empresa, "Integer"),
                new Campo("finalizado", this.Finalizado, "Integer"),
                new Campo("us_cod", this.Us_Cod, "Integer"),
                new Campo("excluido", this.Excluido, "Integer"),
                new Campo("data_processamento", this.Data_Processamento, "DateTime")
            };
        }

        /// <summary>
        /// Explicit implementation that returns the inherited table name, kaizen_expedicao.
        /// </summary>
        string IKaizenEntidade.NomeTabela
        {
            get { return NomeTabela; }
        }
    }
}
