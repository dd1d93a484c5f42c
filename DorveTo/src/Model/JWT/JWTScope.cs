/*
 * Enumerable of claims backed by the enumerator held in `listaEscopos`; when that is null, both
 * interface methods hand out an empty list's enumerator instead.
 */
using System.Collections;
using System.Collections.Generic;
using System.Security.Claims;

namespace DorveTo.Model.JWT
{
    public class JWTScope : IEnumerable<Claim>
    {
        private IEnumerator<Claim> listaEscopos;

        IEnumerator IEnumerable.GetEnumerator()
        {
            return listaEscopos ?? new List<Claim>().GetEnumerator();
        }
        IEnumerator<Claim> IEnumerable<Claim>.GetEnumerator()
        {
            return listaEscopos ?? new List<Claim>().GetEnumerator();
        }
    }
}
