/*
 * Holds one item of a promotion and inserts it as a promocao_itens row, then logs an audit entry
 * for the insert. The three string constants match the Premio values "1", "0" and "2" that the
 * promotion builder assigns.
 */
using LinearMonitorCommons.Model;
using System;

namespace MideZo.Model
{
    public class PromocaoItem : BaseModel
    {
        public const string PRODUTO_CONDICAO = "1";
        public const string PRODUTO_PREMIO = "0";
        public const string PRODUTO_CONDICAO_PREMIO = "2";
        public long PromocaoCodigo { get; set; }
        public int EmpresaCodigo { get; set; }
        public long ProdutoCodigo { get; set; }
        public string CodigoBarra { get; set; }
        public decimal Quantidade { get; set; }
        public int QtdeMaximaPorCupom { get; set; }
        public decimal ValorCombo { get; set; }
        public decimal Valor { get; set; }
        public decimal Desconto { get; set; }
        public int DescontoTipo { get; set; }
        public string Premio { get; set; }
        public string Controle { get; set; }

        public PromocaoItem()
        {
            NomeTabela = "promocao_itens";
            // The id column name is left empty; Gravar writes codigo itself.
            NomeCampoId = "";
        }

        /// <summary>
        /// Clears and rebuilds the field list, so the same object can be written again.
        /// PromocaoCodigo must already be set, as Promocao.Gravar does before calling this. The
        /// integer per-coupon limit is stored as a decimal field.
        /// </summary>
        public void Gravar()
        {
            campos.Clear();

            campos.Add(new Campo("codigo", PromocaoCodigo, TipoDadoCampo.Inteiro));
            campos.Add(new Campo("empresa", EmpresaCodigo, TipoDadoCampo.Inteiro));
            campos.Add(new Campo("es1_cod", ProdutoCodigo, TipoDadoCampo.Inteiro));
            campos.Add(new Campo("es1_codbarra", CodigoBarra));
            campos.Add(new Campo("quantidade", Quantidade, TipoDadoCampo.Decimal));
            campos.Add(new Campo("qtdmax", QtdeMaximaPorCupom, TipoDadoCampo.Decimal));
            campos.Add(new Campo("valorcombo", ValorCombo, TipoDadoCampo.Decimal));
            campos.Add(new Campo("valor", Valor, TipoDadoCampo.Decimal));
            campos.Add(new Campo("premio", Premio));
            campos.Add(new Campo("controle", Controle));
            campos.Add(new Campo("desconto", Desconto, TipoDadoCampo.Decimal));
            campos.Add(new Campo("desconto_tipo", DescontoTipo, TipoDadoCampo.Inteiro));

            base.Salvar(this);

            BaseModel.Auditoria("Promoção Scanntech", "Inclusão", "Item Promocao Codigo:" + PromocaoCodigo + " - Produto: " + ProdutoCodigo, "", EmpresaCodigo);

        }
    }
}
