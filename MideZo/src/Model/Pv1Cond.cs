/*
 * Maps a pv1_cond row, keyed by pv1_cod, onto BaseModel in the same pattern as Pv1. MapearCampos
 * turns the eight properties into columns, and Gravar assigns a code from Util.ProximoCodigo when
 * Pv1_Cod is 0 before saving. Atualizar saves with an optional criterio, and
 * AlimentaValoresCorrentes snapshots the mapping into camposCorrentes.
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
    public class Pv1Cond : BaseModel
    {
        private const string NOME_TABELA = "pv1_cond";

        public Pv1Cond()
            : base()
        {
            this.NomeCampoId = "pv1_cod";
            this.NomeTabela = NOME_TABELA;
            this.IdAutoIncrement = true;
        }

        public int Pv1_Cod { get; set; }
        public int Pv1_Empresa { get; set; }
        public DateTime Pv1_Data { get; set; }
        public int Fn4_Cod { get; set; }
        public int Cgv_Cod { get; set; }
        public int Pv1_Tipo { get; set; }
        public decimal Pv1_Valor { get; set; }
        public decimal ValEntrada { get; set; }

        public void Gravar()
        {
            // The next code comes from pv1_cond's own pv1_cod column, not from pv1. An order's
            // code is therefore kept only when Pv1_Cod is set before the call.
            if (this.Pv1_Cod == 0)
            {
                this.Pv1_Cod = (int)Util.ProximoCodigo(this.NomeTabela, this.NomeCampoId);
            }

            this.campos = this.MapearCampos();
            base.Salvar(this);

            this.Id = this.Pv1_Cod;
        }

        public void Atualizar(string criterio = "")
        {
            this.campos = this.MapearCampos();

            // Id is set before the save here, whereas Gravar sets it after.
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
        /// ValEntrada maps to the column valEntrada, spelled as it stands here.
        /// </summary>
        private List<Campo> MapearCampos()
        {
            return new List<Campo>() {
                    new Campo("pv1_cod", this.Pv1_Cod, "Integer")
                    ,new Campo("pv1_empresa", this.Pv1_Empresa, "Integer")
                    ,new Campo("pv1_data", this.Pv1_Data, "DateTime")
                    ,new Campo("fn4_cod", this.Fn4_Cod, "Integer")
                    ,new Campo("cgv_cod", this.Cgv_Cod, "Integer")
                    ,new Campo("pv1_tipo", this.Pv1_Tipo, "Integer")
                    ,new Campo("pv1_valor", this.Pv1_Valor, "Decimal")
                    ,new Campo("valEntrada", this.ValEntrada, "Decimal")
            };
        }
    }
}
