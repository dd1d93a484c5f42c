/*
 * Maps a transfprod row to ten columns through MapearCampos, which the insert, the update and the
 * snapshot of current values all use, so the column list is defined in one place. Gravar assigns a
 * new code before inserting, and Atualizar saves under the existing code with an optional
 * criterion.
 */
using System;
using System.Collections.Generic;
using LinearMonitorCommons.Model;
using EvneNex.DB;

namespace MideZo.Model
{
    public class TransfProd : BaseModel
    {
        private const string NOME_TABELA = "transfprod";

        public TransfProd()
        {
            NomeCampoId = "codigo";
            NomeTabela = NOME_TABELA;
            IdAutoIncrement = true;
        }

        public long Codigo { get; set; }
        public int CodEmpresa { get; set; }
        public int CodUsu { get; set; }
        public int Ccusto { get; set; }
        public int CodMotivo { get; set; }
        public DateTime Data { get; set; }
        public decimal Total { get; set; }
        public DateTime Data_Digit { get; set; }
        public string Fnb_Cod { get; set; } = string.Empty;
        public string Obs { get; set; } = string.Empty;

        /// <summary>
        /// The next code must be taken before MapearCampos runs, because the mapped list captures
        /// Codigo's value at that moment. Id is copied from Codigo only after the save.
        /// </summary>
        public void Gravar()
        {
            Codigo = Util.ProximoCodigo(NomeTabela, NomeCampoId);
            campos = MapearCampos();
            base.Salvar(this);
            Id = Codigo;
        }

        /// <summary>
        /// Unlike Gravar, this sets Id before calling Salvar, so the base class sees the existing
        /// key. An empty criterio is passed through unchanged.
        /// </summary>
        public void Atualizar(string criterio = "")
        {
            campos = MapearCampos();
            Id = Codigo;
            base.Salvar(this, criterio);
        }

        private List<Campo> MapearCampos()
        {
            return new List<Campo>
            {
                new Campo("codigo", Codigo, "Integer"),
                new Campo("codempresa", CodEmpresa, "Integer"),
                new Campo("codusu", CodUsu, "Integer"),
                new Campo("ccusto", Ccusto, "Integer"),
                new Campo("codmotivo", CodMotivo, "Integer"),
                new Campo("data", Data, "Date"),
                new Campo("total", Total, "Decimal"),
                new Campo("data_digit", Data_Digit, "Date"),
                new Campo("fnb_cod", Fnb_Cod, "String"),
                new Campo("obs", Obs, "String"),
            };
        }

        /// <summary>
        /// Empties the old list, then replaces it with a freshly mapped one that reflects the
        /// current property values.
        /// </summary>
        public void AlimentaValoresCorrentes()
        {
            camposCorrentes.Clear();
            camposCorrentes = MapearCampos();
        }
    }
}
