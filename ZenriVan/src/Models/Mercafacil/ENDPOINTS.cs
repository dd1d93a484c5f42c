/*
 * Holds Mercafacil API paths as relative strings, grouped by version: the v2 data loads and the
 * v2.2 transaction steps. The outer class is internal, and each _BASE constant is private.
 */
namespace ZenriVan.Models.Mercafacil
{
    static class ENDPOINTS
    {
        const string _BASE = "api/";

        public static class V2
        {
            const string _BASE = "api/v2/";

            public static class CARGAS
            {
                const string _BASE = "api/v2/";

                /// <summary>
                /// Each public path is spelled out in full rather than joined from _BASE, so
                /// editing a _BASE leaves these values unchanged.
                /// </summary>
                public const string COUPONS = "api/v2/coupons";

                public const string COUPONS_CANCELLATION = "api/v2/coupons-cancellation";

                public const string COUPONS_LIST = "api/v2/coupons-list";

                public const string OPERATORS = "api/v2/operators";

                public const string PRODUCTS = "api/v2/products";
            }
        }

        public static class V2_2
        {
            const string _BASE = "api/v2.2/";

            public static class TRANSACTION
            {
                /// <summary>
                /// This _BASE matches the prefix of the paths below, but they do not reference it.
                /// </summary>
                const string _BASE = "api/v2.2/transaction/";

                public const string START = "api/v2.2/transaction/start";

                public const string PRE_APPLY = "api/v2.2/transaction/pre-apply";

                public const string MESSAGE = "api/v2.2/transaction/message";

                public const string CONFIRM = "api/v2.2/transaction/confirm";

                public const string CANCEL = "api/v2.2/transaction/cancel";

                public const string APPLY = "api/v2.2/transaction/apply";
            }
        }
    }
}
