/*
 * Entity handled through Entity<T> from a connection and a fixed table string, holding Caixa,
 * Serie and Filial with a NumINI to NumFIM range, an nProt value and an XML string.
 */
using System;
using System.Data;

namespace CydeRo.Entities
{
    public class CydeRoFxInut: Entity<CydeRoFxInut>
    {
        public CydeRoFxInut(IDbConnection connection) : base("cydero_fxinut", connection)
        {
        }
        private CydeRoFxInut()
        {
        }
        /// <summary>
        /// Identity, so the database generates it; unlike CydeRoArqs, this type marks no members
        /// with Key.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Schema.DatabaseGeneratedAttribute(System.ComponentModel.DataAnnotations.Schema.DatabaseGeneratedOption.Identity)]
        public int Id { get; set; }
        public DateTime Data { get; set; }
        public int Caixa { get; set; }
        public int Serie { get; set; }
        public int Filial { get; set; }
        public int NumINI { get; set; }
        public int NumFIM { get; set; }
        public string nProt { get; set; }
        public string XMLNFCE_INUT { get; set; }
        public string Mes_Salto { get; set; }


    }
}
