/*
 * Groups the relative request paths of the CresceVendas admin service into nested static classes,
 * one for loads and one for transactions; callers read the public constants directly.
 */
namespace ZenriVan.Models.CresceVendas
{
    internal class ENDPOINTS
    {
        private const string _BASE = "admin/";

        public static class V2
        {
            private const string _BASE = "admin/api/v2/";

            public static class CARGAS
            {
                private const string _BASE = "admin/api/v2/";
                public const string OVERALL = "admin/api/v2/shops/overall";
                /// <summary>
                /// Sits under admin/reports/v2, unlike every other path here, which sits under
                /// admin/api/v2.
                /// </summary>
                public const string DISCOUNT_STORES = "admin/reports/v2/discount_stores";
            }

            public static class TRANSACOES
            {
                private const string _BASE = "admin/api/v2/";
                public const string SHOPS = "admin/api/v2/shops";
                public const string CHECK_BALANCE = "admin/api/v2/shops/check_balance";
                public const string CANCEL = "admin/api/v2/shops/cancel";
                public const string GET_USUARIOS = "admin/api/v2/get";
            }
        }

    }
}
