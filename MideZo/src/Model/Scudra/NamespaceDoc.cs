/*
 * Holds only an empty internal class, which adds no behaviour to the namespace.
 */
namespace MideZo.Model.Scudra
{
    internal class NamespaceDoc
    {
    }
}
