/*
 * Maps a pv1 row onto BaseModel. MapearCampos builds the column list from the properties, and
 * Gravar, Atualizar and AlimentaValoresCorrentes each rebuild it at call time, so property changes
 * made in between are picked up. Gravar draws a new code when Pv1_Cod is 0 and then saves.
 * Atualizar saves with an optional criterio, and AlimentaValoresCorrentes keeps a snapshot in
 * camposCorrentes.
 */
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using System;
using System.Collections.Generic;
using LinearMonitorCommons.Model;
using EvneNex.DB;
using static LinearMonitorCommons.Helper;

namespace MideZo.Model
{
    public class Pv1:BaseModel
    {
         private const string NOME_TABELA = "pv1";

        /// <summary>
        /// Sets table pv1 and key column pv1_cod. Gravar also uses that column for its next-code
        /// lookup.
        /// </summary>
        public Pv1()
            : base()
        {
            this.NomeCampoId = "pv1_cod";
            this.NomeTabela = NOME_TABELA;
            this.IdAutoIncrement = true;
        }

        public int Pv1_Cod { get; set; }
        public int Pv1_Empresa { get; set; }
        public int Pv1_Reservado { get; set; }
        public decimal Pv1_Frete { get; set; }
        public decimal Pv1_Seguro { get; set; }
        public decimal Pv1_Despesas { get; set; }
        public int Pv1_Dav { get; set; }
        public int Pv1_Prevenda { get; set; }
        public DateTime Pv1_Data { get; set; }
        public int Cg1_Cod { get; set; }
        public int Fn4_Cod { get; set; }
        public string Pv1_Status { get; set; }
        public int Cgv_Cod { get; set; }
        public DateTime Pv1_DtEntrega { get; set; }
        public string Pv1_Obs { get; set; }
        public int Pv1_TipoPr { get; set; }
        public int Pv1_Liberacao { get; set; }
        public DateTime Pv1_HoraEntrega { get; set; }
        public int Pv1_TipoRequisicaoPedido { get; set; }

        /// <summary>
        /// A Pv1_Cod of 0 means no code yet, and Util.ProximoCodigo supplies the next one for
        /// pv1_cod in pv1, cast to int. Id is copied from Pv1_Cod only after Salvar returns.
        /// </summary>
        public void Gravar()
        {
            if (this.Pv1_Cod == 0)
            {
                this.Pv1_Cod = (int)Util.ProximoCodigo(this.NomeTabela, this.NomeCampoId);
            }

            this.campos = this.MapearCampos();
            base.Salvar(this);

            this.Id = this.Pv1_Cod;
        }

        /// <summary>
        /// Unlike Gravar, this sets Id from Pv1_Cod before Salvar runs. It passes criterio through
        /// to Salvar, with an empty string as the default.
        /// </summary>
        public void Atualizar(string criterio = "")
        {
            this.campos = this.MapearCampos();

            this.Id = this.Pv1_Cod;

            base.Salvar(this, criterio);
        }

        /// <summary>
        /// Após realizar a alteração do pedido, alimentar os campos correntes para que seja possível comparar os valores
        /// </summary>
        public void AlimentaValoresCorrentes()
        {
            this.camposCorrentes.Clear();
            this.camposCorrentes = this.MapearCampos();
        }

        /// <summary>
        /// Each column is named with the type string BaseModel receives: pv1_status and pv1_obs go
        /// as String, and the three date properties go as DateTime.
        /// </summary>
        private List<Campo> MapearCampos()
        {
            return new List<Campo>() {
                    new Campo("pv1_cod", this.Pv1_Cod, "Integer")
                    ,new Campo("pv1_empresa", this.Pv1_Empresa, "Integer")
                    ,new Campo("pv1_reservado", this.Pv1_Reservado, "Integer")
                    ,new Campo("pv1_frete", this.Pv1_Frete, "Decimal")
                    ,new Campo("pv1_seguro", this.Pv1_Seguro, "Decimal")
                    ,new Campo("pv1_despesas", this.Pv1_Despesas, "Decimal")
                    ,new Campo("pv1_dav", this.Pv1_Dav, "Integer")
                    ,new Campo("pv1_prevenda", this.Pv1_Prevenda, "Integer")
                    ,new Campo("pv1_data", this.Pv1_Data, "DateTime")
                    ,new Campo("cg1_cod", this.Cg1_Cod, "Integer")
                    ,new Campo("fn4_cod", this.Fn4_Cod, "Integer")
                    ,new Campo("pv1_status", this.Pv1_Status, "String")
                    ,new Campo("cgv_cod", this.Cgv_Cod, "Integer")
                    ,new Campo("pv1_dtentrega", this.Pv1_DtEntrega, "DateTime")
                    ,new Campo("pv1_obs", this.Pv1_Obs, "String")
                    ,new Campo("pv1_tipopr", this.Pv1_TipoPr, "Integer")
                    ,new Campo("pv1_liberacao", this.Pv1_Liberacao, "Integer")
                    ,new Campo("pv1_horaentrega", this.Pv1_HoraEntrega, "DateTime")
                    ,new Campo("pv1_tiporequisicaopedido",this.Pv1_TipoRequisicaoPedido, "Integer")
            };
        }
    }
}
