/*
 * Holds three control key strings and maps the name of each key's constant to a numeric monitor
 * processing id through IdProcessamentoMonitor.
 */
using ZenriVan.Interfaces;
using System;

namespace ZenriVan.Models.iDever
{
    public struct CONTROLES : ICONTROLES
    {
        public const string CUPONS = "idever_controle_cuponsdiario";
        public const string CANCELAMENTOS  = "idever_controle_cancelamento";
        public const string CUPONS_NAO_ENVIADOS = "idever_controle_cupons_naoenviados";

        public int IdProcessamentoMonitor(string nomeConstanteControle)
        {
            // Matches on the constant's identifier, not its value. "CUPONS" returns 120, while the
            // value "idever_controle_cuponsdiario" falls to default and throws
            // NotImplementedException, so callers must pass names such as
            // nameof(CONTROLES.CUPONS).
            switch (nomeConstanteControle)
            {
                case "CUPONS":
                    return 120;
                case "CUPONS_NAO_ENVIADOS":
                    return 118;
                case "CANCELAMENTOS":
                    return 119;
                default:
                    throw new NotImplementedException();
            }
        }
    }
}
