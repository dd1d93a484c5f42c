/*
 * Caches one Http per branch and register pair, so repeated calls for the same pair reuse the same
 * token instance.
 */
using CalmeNo.Model.Shipay.Autenticacao;
using System.Collections.Generic;
using System.Linq;

namespace CalmeNo.Model.Shipay
{
    static class Singletons
    {
        private static Dictionary<TokenBuilder, Http> _https = new Dictionary<TokenBuilder, Http>();

        public static Http Http(int filial, string caixa)
        {
            // Linear search by register and branch. When there is no match, the default pair has a
            // null Value, which leads to a new entry.
            var http = _https.Where(x => x.Key.Caixa == caixa && x.Key.Filial == filial).FirstOrDefault().Value;

            if(http == null)
            {
                var token = new TokenBuilder(caixa, filial);
                http = new Http(new TokenShipayAuth(token));

                // The TokenBuilder is both the key and the token source, so later lookups read its
                // Caixa and Filial.
                _https.Add(token, http);
            }

            return http;
        }
    }
}
