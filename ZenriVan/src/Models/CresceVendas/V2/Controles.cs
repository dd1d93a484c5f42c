/*
 * Names the monitoring-control keys for CresceVendas and maps each one to a numeric
 * processing-monitor id through ICONTROLES.
 */
using System;
using ZenriVan.Interfaces;

namespace ZenriVan.Models.CresceVendas.V2
{
    public struct CONTROLES : ICONTROLES
    {
        public const string TOTAL_VENDAS = "crescevendas_controle_totalvendas";
        public const string DESCONTOS = "crescevendas_controle_descontos";
        public const string CUPONS = "crescevendas_controle_cuponsdiario";
        public const string CANCELAMENTOS = "crescevendas_controle_cancelamento";
        public const string CUPONS_NAO_ENVIADOS = "crescevendas_controle_cupons_naoenviados";

        public int IdProcessamentoMonitor(String nomeConstanteControle)
        {
            // The cases compare against nameof, so they match member names, not constant values.
            // Passing "TOTAL_VENDAS" returns 107, while passing CONTROLES.TOTAL_VENDAS (whose
            // value is "crescevendas_controle_totalvendas") or any other text falls to default and
            // throws NotImplementedException.
            switch (nomeConstanteControle)
            {
                case nameof(TOTAL_VENDAS):
                    return 107;
                case nameof(DESCONTOS):
                    return 111;
                case nameof(CUPONS):
                    return 108;
                case nameof(CANCELAMENTOS):
                    return 109;
                case nameof(CUPONS_NAO_ENVIADOS):
                    return 114; 
                default:
                    throw new NotImplementedException();
            }
        }
    }
}
