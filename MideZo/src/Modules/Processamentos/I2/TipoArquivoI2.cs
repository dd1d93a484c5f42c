/*
 * Wildcard file-name patterns: five match XML files by name prefix, and PEDIDO matches PDF files
 * starting with "DAV_".
 */
namespace MideZo.Modules.Processamentos.I2
{
    public static class TipoArquivoI2
    {
        public const string PRODUTO = "PRODUTOS*.xml";
        public const string CLIENTE = "CLIENTES*.xml";
        public const string CATEGORIA = "CLASSIF_MERCADOLOGICA*.xml";
        public const string DESCONTO = "REGRASPRECOS*.xml";
        public const string RETORNO = "RETORNO*.xml";
        public const string PEDIDO = "DAV_*.pdf";
    }
}
