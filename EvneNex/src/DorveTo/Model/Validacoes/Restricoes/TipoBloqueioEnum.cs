/*
 * Restriction modes 0 to 2; block and contingency alias Bloquear and Avisar.
 */
namespace DorveTo.Model.Validacoes.Restricoes
{
    public enum TipoBloqueioEnum
    {
        Desabilitado = 0,
        Bloquear = 1,
        Avisar = 2,
        block = Bloquear,
        contingency = Avisar
    }
}
