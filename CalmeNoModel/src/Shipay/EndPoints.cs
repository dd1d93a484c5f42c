/*
 * Relative endpoint paths with no leading slash, so they append directly to a base URL that ends
 * in "/".
 */
using System;

namespace CalmeNo.Model.Shipay
{
    class EndPoints
    {
        public const String PDVAUTH = "pdvauth";
        public const String REFRESH_TOKEN = "v2/refresh-token";
        public const String WALLETS = "v1/wallets";

        public const String ORDER = "order";
        public const String REFUND = "refund";
        public const String ORDERV = "orderv";


        public const String PDVSYSAUTH = "pdvsysauth";

    }
}
