/*
 * Nested static classes group relative endpoint paths by version and area. Each path is a
 * compile-time constant built from a private base segment plus a suffix.
 */
namespace ZenriVan.Models.iDever
{
    class ENDPOINTS
    {
        public static class V1
        {
            public static class TRANSACOES
            {
                public class PESSOA
                {
                    /// <summary>
                    /// Private, so it only feeds the public paths below. IDENTIFICAR_CPF becomes
                    /// "pessoa/cpf".
                    /// </summary>
                    private const string _BASE = "pessoa/";

                    public const string IDENTIFICAR_CPF = _BASE + "cpf";
                    public const string PRE_CADASTRO = _BASE + "precadastro";
                }

                public class PROMOCAO
                {
                    private const string _BASE = "promocao/";

                    public const string PROCESSAR_DESCONTOS_ITENS = _BASE + "processardescontositens";
                }

                public class CASHBACK
                {
                    private const string _BASE = "cashback/";

                    public const string RESGATE = _BASE + "resgate";
                    public const string CONSULTAR_SALDO = _BASE + "saldo";
                    /// <summary>
                    /// Repeats "resgate" as a literal instead of using RESGATE, giving
                    /// "cashback/resgate/cancelar". Editing RESGATE will not change this path.
                    /// </summary>
                    public const string CANCELAR = _BASE + "resgate" + "/cancelar";
                }
            }

            /// <summary>
            /// These paths take no base segment, so they are bare names such as "compra".
            /// </summary>
            public static class CARGAS
            {
                public const string COMPRA = "compra";
                public const string CUPONS = "cupons";
            }

        }
    }
}
