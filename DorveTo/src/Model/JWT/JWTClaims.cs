/*
 * Holds four token claim values, typing `_usr` as JWTUser and `scope` as a list of JWTScope.
 */
using System.Collections.Generic;

namespace DorveTo.Model.JWT
{
    public class JWTClaims
    {
        public string unique_name { get; set; }

        public string jti { get; set; }

        public JWTUser _usr { get; set; }

        public List<JWTScope> scope { get; set; }

    }
}
