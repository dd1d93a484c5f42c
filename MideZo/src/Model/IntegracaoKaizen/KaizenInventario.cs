/*
 * Maps one row of the kaizen_inventario table onto typed properties, with nullable dates for the
 * inventory and processing times, and adds no behaviour of its own beyond BaseModel.
 */
using System;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using EvneNex.DB;

namespace MideZo.Model.IntegracaoKaizen
{
    class KaizenInventario : BaseModel
    {
        #region Propriedades Principais / Banco de Dados
        /// <summary>
        /// Declared with new, so this table name is seen only through a KaizenInventario reference;
        /// code that reads NomeTabela through a BaseModel reference gets the base member instead.
        /// </summary>
        public new string NomeTabela { get => "kaizen_inventario"; }

        public int CodInventario { get; set; }
        public int CodEmpresa { get; set; }
        public DateTime? DataInventario { get; set; }
        public string CodBarras { get; set; }
        public int Quant { get; set; }
        public int TipoInventario { get; set; }
        public int CodTipo { get; set; }
        public int UsCod { get; set; }
        public int Status { get; set; }
        public DateTime? DataProcessamento { get; set; }
        public int CodInventarioSeq { get; set; }
       
        #endregion Propriedades Principais / Banco de Dados

        public KaizenInventario()
        {
        }
    }
}
