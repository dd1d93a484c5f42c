/*
 * Applies the Autenticacao attribute to every controller that inherits from it.
 */
using DorveTo.Seguranca;

namespace DorveTo.Controllers.Seguranca
{
    [Autenticacao]
    public class SegurancaController : LogServidorController
    {
    }
}
