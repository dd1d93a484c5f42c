/*
 * Target of the `_usr` claim's JSON in JWTCommons; keys missing from that JSON leave defaults such
 * as zero, false or null.
 */
namespace DorveTo.Model.JWT
{
    public class JWTUser
    {
        public long id { get; set; }

        public long partner { get; set; }

        public string userName { get; set; }

        public string name { get; set; }

        public string email { get; set; }

        public long tenant { get; set; }

        public int company { get; set; }

        public string cnpj { get; set; }

        public int tenantGroup { get; set; }

        public bool isLinear { get; set; }

    }
}
