/*
 * Declares an empty internal class in this namespace, with no members.
 */
namespace MideZo.Model.MercaFacil
{
    internal class NamespaceDoc
    {
    }
}
