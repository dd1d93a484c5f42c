/*
 * Validates a signed JWT once, in the constructor, and keeps its claims in `jti`. The two public
 * readers then filter that list: one returns every `scope` claim and the other deserializes the
 * `_usr` claim's JSON into a JWTUser. A failed validation leaves `jti` null, and each reader
 * catches the resulting exception and returns null, so callers must check for null.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Claims;
using System.Text;
using Microsoft.IdentityModel.Tokens;
using Newtonsoft.Json;
using EvneNex.Model;
using System.IdentityModel.Tokens.Jwt;

namespace DorveTo.Model.JWT
{
    public class JWTCommons
    {
        private IEnumerable<Claim> jti;

        public JWTCommons(string _senhaToken, string _token)
        {
            this.jti = RetornarDadosToken(_senhaToken, _token);
        }

        private IEnumerable<Claim> RetornarDadosToken(string _senhaToken, string _token)
        {
            try
            {
                // The secret's ASCII bytes form the symmetric key, so any non-ASCII character in
                // it is replaced before use.
                byte[] secret = Encoding.ASCII.GetBytes(_senhaToken);
                JwtSecurityTokenHandler handler = new JwtSecurityTokenHandler();

                // Signature and expiry are checked but issuer and audience are not, and a token
                // with no expiration claim still passes.
                TokenValidationParameters parametros = new TokenValidationParameters
                {
                    ValidateIssuerSigningKey = true,
                    IssuerSigningKey = new SymmetricSecurityKey(secret),
                    RequireSignedTokens = true,
                    ValidateIssuer = false,
                    ValidateAudience = false,
                    ValidateLifetime = true,
                    RequireExpirationTime = false
                };

                SecurityToken tokenValidado;
                // Throws on a bad signature, malformed text or an expired token; the catch turns
                // that into null.
                handler.ValidateToken(_token, parametros, out tokenValidado);

                JwtSecurityToken JWTtoken = tokenValidado as JwtSecurityToken;
                if (JWTtoken == null)
                    return null;
                return JWTtoken.Claims;
            }
            catch (Exception)
            {
                return null;
            }
        }

        public IEnumerable<Claim> RetornarListaEscopos()
        {
            try
            {
                return jti.Where(claim => claim.Type == "scope").ToList();
            }
            catch (Exception)
            {
                return null;
            }
        }

        public JWTUser RetornarDadosUsuario()
        {
            try
            {
                // First throws when no `_usr` claim exists; that case, like unparsable JSON,
                // returns null.
                var u = jti.First(claim => claim.Type == "_usr");
                return JsonConvert.DeserializeObject<JWTUser>(u.Value);
            }
            catch (Exception)
            {
                return null;
            }
        }

    }
}
