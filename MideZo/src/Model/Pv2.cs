/*
 * Maps a pv2 order line onto BaseModel, keyed by pv1_cod. MapearCampos converts the 27 properties
 * into columns, Gravar draws a code when Pv1_Cod is 0 and saves, and Atualizar saves with an
 * optional criterio. AlimentaValoresCorrentes snapshots the mapping into camposCorrentes.
 * PedidoVenda multiplies the es1_* per-unit prices stored on each line by pv2_quant for its cost
 * and purchase totals.
 */
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using EvneNex.DB;
using static LinearMonitorCommons.Helper;

namespace MideZo.Model
{
    public class Pv2: BaseModel
    {
        private const string NOME_TABELA = "pv2";

        public Pv2()
            : base()
        {
            // The key is pv1_cod, the order code, not a line number of its own.
            this.NomeCampoId = "pv1_cod";
            this.NomeTabela = NOME_TABELA;
            this.IdAutoIncrement = true;
        }

        public int Pv1_Cod { get; set; }
        public int Pv1_Empresa { get; set; }
        public DateTime Pv1_Data { get; set; }
        public int Pv2_Nitem { get; set; }
        public int Es1_Cod { get; set; }
        public decimal Pv2_VUnit { get; set; }
        public decimal Pv2_Quant { get; set; }
        public decimal Pv2_Desconto { get; set; }
        public decimal Pv2_Acrescimo { get; set; }
        public decimal Pv2_TotItem { get; set; }
        public int Fa7_Num { get; set; }
        public string Pv2_Um { get; set; }
        public string Es1_Codbarra { get; set; }
        public int Cg1_Cod { get; set; }
        public decimal Pv2_Ngl { get; set; }
        /// <summary>
        /// Nonzero marks the line as cancelled, and PedidoVenda's totals take only lines where it
        /// is 0.
        /// </summary>
        public int Pv2_Cancelado { get; set; }
        public decimal Es1_Qembv { get; set; }
        public decimal Es1_PrCusto { get; set; }
        public decimal Es1_PrCompra { get; set; }
        public decimal Es1_PrVarejo { get; set; }
        public int Cgv_Cod { get; set; }
        public int Pv2_Reservado { get; set; }
        public decimal Pv2_Margem { get; set; }
        public decimal Pv2_QTotal { get; set; }
        public TimeSpan Pv2_Hora { get; set; }
        public decimal Es1_Pmz { get; set; }
        public int Pv2_DescontoVal { get; set; }

        /// <summary>
        /// With Pv1_Cod 0 the code is the next pv1_cod value within pv2, not a pv1 header code. To
        /// place the line on an existing order, Pv1_Cod must be set first.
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
        /// Id is set before Salvar here, whereas Gravar sets it after. criterio is passed through
        /// unchanged.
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
            // Pv1_Data goes as Date, unlike in Pv1 where it is DateTime, and the TimeSpan Pv2_Hora
            // goes as DateTime. BaseModel's handling of these type names decides the stored form.
            return new List<Campo>() {
                    new Campo("pv1_cod", this.Pv1_Cod, "Integer")
                    ,new Campo("pv1_empresa", this.Pv1_Empresa, "Integer")
                    ,new Campo("pv1_data", this.Pv1_Data, "Date")
                    ,new Campo("pv2_nitem", this.Pv2_Nitem, "Integer")
                    ,new Campo("es1_cod", this.Es1_Cod, "Integer")
                    ,new Campo("pv2_vunit", this.Pv2_VUnit, "Decimal")
                    ,new Campo("pv2_quant", this.Pv2_Quant, "Decimal")
                    ,new Campo("pv2_desconto", this.Pv2_Desconto, "Decimal")
                    ,new Campo("pv2_acrescimo", this.Pv2_Acrescimo, "Decimal")
                    ,new Campo("pv2_totitem", this.Pv2_TotItem, "Decimal")
                    ,new Campo("fa7_num", this.Fa7_Num, "Integer")
                    ,new Campo("pv2_um", this.Pv2_Um, "String")
                    ,new Campo("es1_codbarra", this.Es1_Codbarra, "String")
                    ,new Campo("cg1_cod", this.Cg1_Cod, "Integer")
                    ,new Campo("pv2_ngl", this.Pv2_Ngl, "Decimal")
                    ,new Campo("pv2_cancelado", this.Pv2_Cancelado, "Integer")
                    ,new Campo("es1_qembv", this.Es1_Qembv, "Decimal")
                    ,new Campo("es1_prcusto", this.Es1_PrCusto, "Decimal")
                    ,new Campo("es1_prcompra", this.Es1_PrCompra, "Decimal")
                    ,new Campo("es1_prvarejo", this.Es1_PrVarejo, "Decimal")
                    ,new Campo("cgv_cod", this.Cgv_Cod, "Integer")
                    ,new Campo("pv2_reservado", this.Pv2_Reservado, "Integer")
                    ,new Campo("pv2_margem", this.Pv2_Margem, "Decimal")
                    ,new Campo("pv2_qtotal", this.Pv2_QTotal, "Decimal")
                    ,new Campo("pv2_hora", this.Pv2_Hora, "DateTime")
                    ,new Campo("es1_pmz", this.Es1_Pmz, "Decimal")
                    ,new Campo("pv2_descontoval", this.Pv2_DescontoVal, "Integer")
            };

        }
    }
}
