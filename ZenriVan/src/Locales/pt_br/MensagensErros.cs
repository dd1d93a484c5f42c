/*
 * Portuguese error texts; the one message here covers failing to reach the database while saving a
 * transaction.
 */
using ZenriVan.Locales.geral;

namespace ZenriVan.Locales.pt_br
{
    public class MensagensErros : IMensagensErros
    {
        public string MENSAGEM_ERRO_CONEXAO_BANCO { get; } =
            "Não foi possível conectar no Banco de dados para gravar a transação. Entre em contato com o suporte técnico!";
    }
}
