/*
 * Declares an internal class that holds no members or behavior.
 */
namespace DorveTo.Model.CupomVerde.Autenticacao
{
    class Token
    {
    }
}
