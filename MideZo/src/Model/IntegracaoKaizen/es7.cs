/*
 * Plain record tied to the es7 table. It carries document, product, quantity, price, status, tax
 * and file-import fields, but defines no field mapping or save methods.
 */
using System;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;

namespace MideZo.Model.IntegracaoKaizen
{
    class es7 : BaseModel
    {
        /// <summary>
        /// Hides the inherited NomeTabela. It returns es7 only when read through an es7 reference.
        /// </summary>
        public string NomeTabela
        {
            get { return "es7"; }
        }
        public int es7Num { get; set; }
        public int es1Cod { get; set; }
        public string CodBarras { get; set; }
        public int es1Alx { get; set; }
        /// <summary>
        /// es7Data is the only nullable member, so every numeric field left unset reads as zero
        /// rather than as missing.
        /// </summary>
        public DateTime? es7Data { get; set; }
        public int es7Empresa { get; set; }
        public string es1Um { get; set; }
        public string es7Doc { get; set; }
        public decimal es1PrUnit { get; set; }
        public decimal es7Qfisico { get; set; }
        public decimal es7Qatual { get; set; }
        public string es7Ciac { get; set; }
        public int es7Status { get; set; }
        public decimal es1PrCusto { get; set; }
        public decimal es1PrCompra { get; set; }
        public decimal es2Qatu { get; set; }
        public int es7Tipo { get; set; }
        public int es7Codaux { get; set; }
        public int es7TipoPreco { get; set; }
        public int es7Pagina { get; set; }
        public int es1Tributacao { get; set; }
        /// <summary>
        /// The import file name and time are kept as plain strings, with no parsing here.
        /// </summary>
        public string NomeArquivo { get; set; }
        public string HoraImporta { get; set; }
        public int es7AtualizouEstoque { get; set; }
        public string es1Csticms { get; set; }
        public int es7Auto { get; set; }
        public decimal es7Total { get; set; }
        public decimal es7Valorir { get; set; }
        public int spedMotivo { get; set; }
        public int SpedTipo { get; set; }
        public int SpedCod { get; set; }
    }
}
