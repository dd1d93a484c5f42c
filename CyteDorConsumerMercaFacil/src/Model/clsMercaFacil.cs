using System;
using System.Collections.Generic;
using System.Linq;
using CyteDor.Consumer.MercaFacil;
using CyteDor.Entities.Integracao;
using CyteDor.Model.MercaFacil;

namespace CyteDor.Model.Integracoes.MercaFacil
{
    /// <summary>
    /// A product discount as the till lists it (clsPlugin.MercaFacil_Consultar_Descontos).
    /// </summary>
    public class ProductDiscount
    {
        public string id { get; set; }
        public string barCode { get; set; }
        public decimal discount { get; set; }
    }

    /// <summary>
    /// Customer and discount lookup of the customer's open transaction.
    /// </summary>
    public class RetornoMercaFacil
    {
        public string transaction_id { get; set; }
        public MensageriaResponse mensagem { get; set; }
        public List<ProductDiscount> product_discounts { get; set; } = new List<ProductDiscount>();
        public RespostaOK confirmacao { get; set; }
        public string erro { get; set; }
    }

    /// <summary>
    /// The till's Mercafacil calls (VelleTo.clsPlugin), run through the transaction consumer. The
    /// customer's transaction id is kept per CPF between the lookup and the confirmation.
    /// </summary>
    public class clsMercaFacil
    {
        private static readonly Dictionary<string, string> _transacoes = new Dictionary<string, string>();
        private static string _ultimaTransacao;
        private readonly MercaFacilTransacoesCoreConsumer _consumer = new MercaFacilTransacoesCoreConsumer();

        /// <summary>
        /// The till's store and number, which the till's clsPlugin gives from its settings.
        /// </summary>
        public int Filial { get; set; }
        public int Caixa { get; set; }

        public bool MF_Consultar_Cliente(string CpfCnpj, ref object ObjRetorno, string AppPath)
        {
            var ret = new RetornoMercaFacil();
            ObjRetorno = ret;
            string mensagem = "";
            int tentativa = 0;
            var resp = _consumer.IniciarTransacao(new DadosIntegracaoCore { Filial = Filial }, new ListIniciaTransacao { NumCPF = CpfCnpj, Filial = Filial, Caixa = Caixa }, ref mensagem, ref tentativa);
            ret.erro = mensagem;
            if (resp == null) return false;
            ret.mensagem = resp;
            ret.transaction_id = resp.Transaction_id;
            _transacoes[CpfCnpj ?? ""] = resp.Transaction_id;
            _ultimaTransacao = resp.Transaction_id;
            return true;
        }

        public bool MF_Consultar_Descontos(string CpfCnpj, ref object ObjRetorno, string AppPath)
        {
            if (!_transacoes.TryGetValue(CpfCnpj ?? "", out var idTransacao) && !MF_Consultar_Cliente(CpfCnpj, ref ObjRetorno, AppPath))
                return false;
            var ret = ObjRetorno as RetornoMercaFacil ?? new RetornoMercaFacil();
            ObjRetorno = ret;
            idTransacao = _transacoes[CpfCnpj ?? ""];
            string mensagem = "";
            int tentativa = 0;
            var resp = _consumer.Resposta_Apply(idTransacao, Filial, "", ref mensagem, ref tentativa);
            ret.transaction_id = idTransacao;
            ret.erro = mensagem;
            if (resp?.Result == null) return false;
            ret.product_discounts = (resp.Result.Itens ?? new List<ItemDesconto>())
                .Select(i => new ProductDiscount { id = i.Codigo, barCode = i.CodigoBarras, discount = i.Desconto }).ToList();
            return true;
        }

        public bool MF_Sales_Confirmations(int nrv, string data, bool cancelado, ref object ObjRetorno, string AppPath)
        {
            var ret = new RetornoMercaFacil { transaction_id = _ultimaTransacao };
            ObjRetorno = ret;
            if (string.IsNullOrEmpty(_ultimaTransacao)) return false;
            string mensagem = "";
            int tentativa = 0;
            ret.confirmacao = cancelado
                ? _consumer.CancelarFinished(Filial, _ultimaTransacao, 1, ref mensagem, ref tentativa)
                : _consumer.ConfirmarFinished(Filial, _ultimaTransacao, "", ref mensagem, true, ref tentativa, nrv.ToString(), Caixa.ToString());
            ret.erro = mensagem;
            return ret.confirmacao != null && ret.confirmacao.Success;
        }

        /// <summary>
        /// Thread body: confirms the last open transaction, logging the result.
        /// </summary>
        public void TH_Validacao_MF_Sales_Confirmations(object AppPath)
        {
            object ret = null;
            var ok = MF_Sales_Confirmations(0, DateTime.Now.ToString("yyyy-MM-dd"), false, ref ret, AppPath as string);
            Util.CriarLog($"MercaFacil confirmação pendente: {ok}", "clsMercaFacil", "TH_Validacao_MF_Sales_Confirmations", TipoLog.CyteDor);
        }
    }
}
