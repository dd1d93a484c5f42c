/*
 * Values are powers of two, so several characteristics can be combined into one integer with
 * bitwise OR.
 */
namespace MideZo.Model.SGWeb.ParceirosClienteFornecedor
{
    public enum Caracteristica
    {
        Funcionario = 1,
        Fornecedor = 2,
        Cliente = 4,
        Contato = 8
    }
}
