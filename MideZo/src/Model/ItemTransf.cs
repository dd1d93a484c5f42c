/*
 * Writes one itemtransf row. Gravar takes a fresh key from Util.ProximoCodigo, lists every column
 * in campos, saves through Salvar and then copies the key into Id.
 */
using LinearMonitorCommons.Model;
using System;

namespace MideZo.Model
{
    public class ItemTransf : BaseModel
    {
        private const string NOME_TABELA = "itemtransf";

        public ItemTransf()
        {
            NomeCampoId = "codigo";
            NomeTabela = NOME_TABELA;
            // Although the table is marked auto-increment, Gravar supplies the codigo value
            // itself.
            IdAutoIncrement = true;
        }
        public long Codigo { get; set; }
        public long CodTransf { get; set; }
        public int CodEmpresa { get; set; }
        public long CodProd { get; set; }
        public decimal Qtde { get; set; }
        public decimal PrUnit { get; set; }
        public int AtuEstoque { get; set; }
        public decimal PrCompra { get; set; }
        public decimal PrCusto { get; set; }
        public decimal QAtu { get; set; }
        public int Us_Cod { get; set; }
        public int CodMotivo { get; set; }
        public int Cg9_Cod { get; set; }

        public void Gravar()
        {
            campos.Clear();

            // Any Codigo set beforehand is discarded, because each call asks Util.ProximoCodigo
            // again for the key.
            Codigo = Util.ProximoCodigo(NomeTabela, NomeCampoId);
            campos.Add(new Campo("codigo", Codigo, "Integer"));
            campos.Add(new Campo("codtransf", CodTransf, "Integer"));
            campos.Add(new Campo("codempresa", CodEmpresa, "Integer"));
            campos.Add(new Campo("codprod", CodProd, "Integer"));
            campos.Add(new Campo("qtde", Qtde, "Decimal"));
            campos.Add(new Campo("prunit", PrUnit, "Decimal"));
            campos.Add(new Campo("atuestoque", AtuEstoque, "Integer"));
            campos.Add(new Campo("prcompra", PrCompra, "Decimal"));
            campos.Add(new Campo("prcusto", PrCusto, "Decimal"));
            campos.Add(new Campo("qatu", QAtu, "Decimal"));
            campos.Add(new Campo("us_cod", Us_Cod, "Integer"));
            campos.Add(new Campo("codmotivo", CodMotivo, "Integer"));
            campos.Add(new Campo("cg9_cod", Cg9_Cod, "Integer"));
            Salvar(this);
            // Id is assigned from Codigo only after Salvar returns.
            Id = Codigo;
        }

    }
}
