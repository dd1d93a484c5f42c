/*
 * Maps poster-integration headers and their items to the integracao_cartaz and
 * integracao_cartaz_itens tables through BaseModel. Each class sets its table and key column in
 * its constructor. MapearCampos turns the current property values into a list of Campo entries,
 * each holding a column name, a value and a type tag. Gravar takes the next key from
 * Util.ProximoCodigo, rebuilds that list and saves. Atualizar rebuilds the list and saves with an
 * optional criterion. AlimentaValoresCorrentes stores the same list in camposCorrentes as a
 * snapshot of the current values.
 */
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;

namespace MideZo.Model.IntegracaoCartaz
{
    public class MIntegracaoCartaz : BaseModel
    {
        public MIntegracaoCartaz()
        {
            this.NomeTabela = "integracao_cartaz";
            this.NomeCampoId = "id";
        }

        public int Filial { get; set; }
        public string Titulo { get; set; }
        public int Tipo_Cartaz { get; set; }
        public int Status { get; set; }
        public DateTime? Data_Integracao { get; set; }
        public int Usuario_Cadastro { get; set; }
        public DateTime Data_Cadastro { get; set; }
        public int Usuario_Alteracao { get; set; }
        public DateTime Data_Alteracao { get; set; }

        public String Url { get; set; }

        /// <summary>
        /// Starts as an empty list so items can be added without a null check. The header's Gravar
        /// does not save this list; each item is written by its own Gravar.
        /// </summary>
        public List<MIntegracaoCartazItens> Itens { get; set; } = new List<MIntegracaoCartazItens>();

        public void Gravar()
        {
            // The key is set before MapearCampos runs, because the field list copies property
            // values when it is built. In the opposite order the saved id column would hold the
            // previous Id.
            this.Id = (int)Util.ProximoCodigo(this.NomeTabela, this.NomeCampoId);
            this.campos = this.MapearCampos();
            base.Salvar(this);
        }

        /// <summary>
        /// Rebuilds the fields so that changes made since the last save are included. The criterion
        /// is passed to Salvar unchanged, and is empty by default.
        /// </summary>
        public void Atualizar(string criterio = "")
        {
            this.campos = this.MapearCampos();
            base.Salvar(this, criterio);
        }

        /// <summary>
        /// Replaces the snapshot with the values the properties hold right now.
        /// </summary>
        public void AlimentaValoresCorrentes()
        {
            this.camposCorrentes.Clear();
            this.camposCorrentes = this.MapearCampos();
        }

        /// <summary>
        /// Tipo_Cartaz and Url have no entry here, so neither Gravar nor Atualizar writes them.
        /// Data_Integracao is nullable and is passed to Campo as it is.
        /// </summary>
        private List<Campo> MapearCampos()
        {
            return new System.Collections.Generic.List<Campo>()
            {
                new Campo("id", this.Id, "Integer"),
                new Campo("filial", this.Filial, "Integer"),
                new Campo("titulo", this.Titulo, "String"),
                new Campo("status", this.Status, "Integer"),
                new Campo("data_integracao", this.Data_Integracao, "DateTime"),
                new Campo("usuario_cadastro", this.Usuario_Cadastro, "Integer"),
                new Campo("data_cadastro", this.Data_Cadastro, "DateTime"),
                new Campo("usuario_alteracao", this.Usuario_Alteracao, "Integer"),
                new Campo("data_alteracao", this.Data_Alteracao, "DateTime")
            };
        }
    }

    public class MIntegracaoCartazItens : BaseModel
    {
        public MIntegracaoCartazItens()
        {
            this.NomeTabela = "integracao_cartaz_itens";
            this.NomeCampoId = "id";
        }

        public long Id_Cod_Integracao { get; set; }
        public int Filial { get; set; }
        public long Cod_Produto { get; set; }
        public string Cod_Barra { get; set; }
        public string Descricao_Produto { get; set; }
        public decimal Valor { get; set; }
        public decimal Valor_Promocional { get; set; }

        public void Gravar()
        {
            // As in the header, the key is assigned before the fields are mapped so that the new
            // id is part of the saved row.
            this.Id = (int)Util.ProximoCodigo(this.NomeTabela, this.NomeCampoId);
            this.campos = this.MapearCampos();
            base.Salvar(this);
        }

        public void Atualizar(string criterio = "")
        {
            this.campos = this.MapearCampos();
            base.Salvar(this, criterio);
        }

        public void AlimentaValoresCorrentes()
        {
            this.camposCorrentes.Clear();
            this.camposCorrentes = this.MapearCampos();
        }

        /// <summary>
        /// Both prices are tagged Decimal, and the product and integration codes are tagged
        /// Integer.
        /// </summary>
        private List<Campo> MapearCampos()
        {
            return new System.Collections.Generic.List<Campo>()
            {
                new Campo("id", this.Id, "Integer"),
                new Campo("id_cod_integracao", this.Id_Cod_Integracao, "Integer"),
                new Campo("filial", this.Filial, "Integer"),
                new Campo("cod_produto", this.Cod_Produto, "Integer"),
                new Campo("cod_barra", this.Cod_Barra, "String"),
                new Campo("descricao_produto", this.Descricao_Produto, "String"),
                new Campo("valor", this.Valor, "Decimal"),
                new Campo("valor_promocional", this.Valor_Promocional, "Decimal")
            };
        }
    }
}
