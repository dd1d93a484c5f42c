/*
 * Maps a pv2_aux row of four integer columns onto BaseModel: pv1_cod, pv1_empresa, pv2_nitem and
 * pv2_status. It follows the same Gravar, Atualizar, AlimentaValoresCorrentes and MapearCampos
 * pattern as Pv2.
 */
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System.Collections.Generic;
using EvneNex.DB;
using static LinearMonitorCommons.Helper;

namespace MideZo.Model
{
    public class Pv2Aux : BaseModel
    {
        private const string NOME_TABELA = "pv2_aux";

        public Pv2Aux()
            : base()
        {
            this.NomeCampoId = "pv1_cod";
            this.NomeTabela = NOME_TABELA;
            this.IdAutoIncrement = true;
        }

        public int Pv1_Cod { get; set; }
        public int Pv1_Empresa { get; set; }
        public int Pv2_Nitem { get; set; }
        public int Pv2_Status { get; set; }

        public void Gravar()
        {
            // A 0 code draws the next pv1_cod from pv2_aux itself. The row carries an existing
            // order's code only when Pv1_Cod is set beforehand.
            if (this.Pv1_Cod == 0)
            {
                this.Pv1_Cod = (int)Util.ProximoCodigo(this.NomeTabela, this.NomeCampoId);
            }

            this.campos = this.MapearCampos();
            base.Salvar(this);

            this.Id = this.Pv1_Cod;
        }

        /// <summary>
        /// Id is set from Pv1_Cod before the save, and criterio is passed to Salvar as given.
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

        private List<Campo> MapearCampos()
        {
            return new List<Campo>() {
                    new Campo("pv1_cod", this.Pv1_Cod, "Integer")
                    ,new Campo("pv1_empresa", this.Pv1_Empresa, "Integer")
                    ,new Campo("pv2_nitem", this.Pv2_Nitem, "Integer")
                    ,new Campo("pv2_status", this.Pv2_Status, "Integer")
            };
        }
    }
}
