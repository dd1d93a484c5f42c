/*
 * Integration kinds whose Description attribute holds display text; there is one member.
 */
using System.ComponentModel;

namespace MideZo.Services.IntegracaoCartaz
{
    public enum EnumIntegracao
    {
        [Description("Integração DS - Envio de Dados")]
        IntegracaoDsCartaz = 0
    }
}
