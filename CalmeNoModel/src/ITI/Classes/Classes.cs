namespace CalmeNo.Model.ITI.Classes
{
    /// <summary>
    /// Keys of every ITI call: the api key header and the client and contract of the route.
    /// </summary>
    public class Dados_Base
    {
        public string ApiKey { get; set; }
        public string id_client { get; set; }
        public string id_contrato { get; set; }
    }

    public class Loja
    {
        public string id_loja { get; set; }
    }

    public class Caixa
    {
        public string id_caixa { get; set; }
    }

    // Replies of the ITI calls, handed to the caller as objRetorno: each carries the ids the
    // provider sends, which the caller passes on to the routes of the next calls.
    public class Consulta_Contrato
    {
        public string id_client { get; set; }
        public string id_contrato { get; set; }
    }

    public class Dados_Loja
    {
        public string id_loja { get; set; }
    }

    public class Dados_Caixa
    {
        public string id_caixa { get; set; }
    }

    public class Dados_Pedido
    {
        public string id_pedido { get; set; }
    }

    public class Ret_Incluir_Pedido
    {
        public string id_pedido { get; set; }
    }

    public class Dados_Transacao
    {
        public string id_transacao { get; set; }
    }

    public class Dados_Transacoes { }

    public class Dados_Liquidacao
    {
        public string id_liquidacao { get; set; }
    }

    public class Dados_Liquidacoes { }
}
