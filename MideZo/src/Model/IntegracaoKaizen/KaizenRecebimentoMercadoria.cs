/*
 * Holds a goods-receipt record for kaizen_recebimento_mercadoria: invoice company, number, series
 * and model, supplier, user, status and dates. It defines no field mapping or save methods of its
 * own.
 */
using LinearMonitorCommons.Model;
using System;

namespace MideZo.Model.IntegracaoKaizen
{
    public class KaizenRecebimentoMercadoria : BaseModel
    {
        /// <summary>
        /// Declares its own read-only table name, which hides the inherited NomeTabela. This value
        /// is seen only through a reference of this class's type.
        /// </summary>
        public string NomeTabela
        {
            get { return "kaizen_recebimento_mercadoria"; }
        }
        public int CodKaizen { get; set; }
        public int CodEmpresa { get; set; }
        public int NotaEmpresa { get; set; }
        public int NotaNumero { get; set; }
        public string NotaSerie { get; set; }
        public string NotaModelo { get; set; }
        public int Fornecedor { get; set; }
        public DateTime? DataEmissao { get; set; }
        public int UsCod { get; set; }
        public int Status { get; set; }
        public DateTime? DataProcessamento { get; set; }
    }
}
