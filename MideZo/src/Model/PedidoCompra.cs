/*
 * Represents a purchase order stored in cm11, together with its items. Gravar picks the next
 * cm11_num within the order's company, fills the base-class campos list column by column, saves
 * the header through Salvar, then saves each item with the order number and a sequence that starts
 * at 1. TotalProdutos adds price times quantity over the items in memory. CalcularPmz passes
 * Codigo and the company code to an object from the injected IDBHelperController and releases that
 * object afterwards, so Codigo must already identify a saved order.
 */
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Dynamic;
using System.Linq;
using EvneNex.Interface;

namespace MideZo.Model
{
    public class PedidoCompra : BaseModel
    {
        /// <summary>
        /// Resolved once in the constructor through EvneNex.ServiceInjector and used only by
        /// CalcularPmz.
        /// </summary>
        private readonly IDBHelperController _dBHelperController;

        public long Codigo { get; set; }
        public CondicaoPagamento CondicaoPagamento { get; set; }
        public Comprador Comprador { get; set; }
        public Fornecedor Fornecedor { get; set; }
        public DateTime DataEntrega { get; set; }
        public DateTime DataFaturamento { get; set; }
        public decimal Desconto { get; set; }
        public DateTime Data { get; set; }
        public decimal Total { get; set; }
        public string Observacao { get; set; }
        public int Bonificacao { get; set; }
        public decimal Frete { get; set; }
        public decimal Despesa { get; set; }
        public decimal Transporte { get; set; }
        public Empresa Empresa { get; set; }
        public int Multa { get; set; }
        public decimal IpiAvulso { get; set; }
        public decimal DescontoAvulso { get; set; }
        public int Area { get; set; }
        public int DiasGiro { get; set; }
        public int TipoFrete { get; set; }
        public string EnderecoCobranca { get; set; }
        public int NumeroBonificacao { get; set; }
        public int EmpresaBonificacao { get; set; }
        public int DescontoFinanceiro { get; set; }
        public int PrazoEntrega { get; set; }
        public int Cm11Controle { get; set; }
        public string Usuario { get; set; }

        public List<PedidoCompraItem> Itens { get; set; }

        public PedidoCompra()
        {
            // Empresa is not created here and stays null until it is set, yet Gravar and
            // CalcularPmz read Empresa.Codigo.
            _dBHelperController = EvneNex.ServiceInjector.RecuperaServico<IDBHelperController>();
            NomeCampoId = "cm11_num";
            NomeTabela = "cm11";
            Fornecedor = new Fornecedor();
            Comprador = new Comprador();
            CondicaoPagamento = new CondicaoPagamento();
            Itens = new List<PedidoCompraItem>();

        }

        public void Gravar()
        {
            // The where clause appended to the table name limits numbering to Empresa.Codigo.
            // Codigo is reassigned on every call, so calling Gravar again saves the order under a
            // new number.
            Codigo = Util.ProximoCodigo(NomeTabela + " where cm11_empresa = " + Empresa.Codigo, "cm11_num");
            campos.Clear();
            campos.Add(new Campo("cm11_num", Codigo, "Integer"));
            campos.Add(new Campo("fn4_cod", CondicaoPagamento.Codigo, "Integer"));
            campos.Add(new Campo("cg9_cod", Comprador.Codigo, "Integer"));
            campos.Add(new Campo("cg2_cod", Fornecedor.Codigo, "Integer"));
            campos.Add(new Campo("cm11_dtentrega", DataEntrega, "Date"));
            campos.Add(new Campo("cm11_dtfat", DataFaturamento, "Date"));
            campos.Add(new Campo("cm11_desconto", Desconto, "Decimal"));
            campos.Add(new Campo("cm11_data", Data, "Date"));
            campos.Add(new Campo("cm11_total", Total, "Decimal"));
            // Text columns use the two-argument Campo with no data type.
            campos.Add(new Campo("cm11_obs", Observacao));
            campos.Add(new Campo("cm11_bonificacao", Bonificacao, "Decimal"));
            campos.Add(new Campo("cm11_frete", Frete, "Decimal"));
            campos.Add(new Campo("cm11_despesa", Despesa, "Decimal"));
            campos.Add(new Campo("cm11_transp", Transporte, "Integer"));
            campos.Add(new Campo("cm11_empresa", Empresa.Codigo, "Integer"));
            campos.Add(new Campo("cm11_mult", Multa, "Decimal"));
            campos.Add(new Campo("cm11_ipiavulso", IpiAvulso, "Decimal"));
            campos.Add(new Campo("cm11_descontoavulso", DescontoAvulso, "Decimal"));
            campos.Add(new Campo("cm11_area", Area, "Decimal"));
            campos.Add(new Campo("cm11_diasgiro", DiasGiro, "Integer"));
            campos.Add(new Campo("cm11_tipofrete", TipoFrete, "Integer"));
            campos.Add(new Campo("cg1_endcobranca", EnderecoCobranca));
            campos.Add(new Campo("cm11_numbonif", NumeroBonificacao, "Integer"));
            campos.Add(new Campo("cm11_empbonif", EmpresaBonificacao, "Integer"));
            campos.Add(new Campo("cm11_descfinanceiro", DescontoFinanceiro, "Decimal"));
            campos.Add(new Campo("cm11_prazoentrega", PrazoEntrega, "Integer"));
            campos.Add(new Campo("cm11_controle", Cm11Controle, "Integer"));
            campos.Add(new Campo("cm11_user", Usuario));

            // Saves the header before the items so the items can refer to Codigo. Salvar's return
            // value is not checked.
            Salvar(this);

            foreach (var item in Itens)
            {
                // IndexOf returns the first matching position: items [a, b, c] get 1, 2 and 3,
                // while an entry listed twice gets the same number both times.
                item.Gravar(Codigo, Itens.IndexOf(item) + 1);
            }
        }

        public decimal TotalProdutos()
        {
            // Uses only in-memory items, so an empty list gives 0.
            return Convert.ToDecimal(Itens.Sum(item => item.ObterPrecoCompra() * item.Quantidade));
        }

        public void CalcularPmz()
        {
            // The object is dynamic, so CalcularPmzPedido is resolved only at run time.
            dynamic objetoLinearUtil = _dBHelperController.InstanciaLinearUtil();
            objetoLinearUtil.CalcularPmzPedido(Codigo, Empresa.Codigo);
            // Releases the helper object once the calculation returns.
            _dBHelperController.FinalizaLinearUtil();
            objetoLinearUtil = null;
        }
    }
}
