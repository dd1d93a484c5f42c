/*
 * Declares the CresceVendas V2 user lookup by registro and the balance lookup from a Saldo, each
 * asynchronous and each taking a filial.
 */
using ZenriVan.Models.CresceVendas.V2;
using System.Threading.Tasks;

namespace ZenriVan.Interfaces.CresceVendas
{
    public interface ICadastroUsuarioService
    {
        Task<UsuarioResponse> ConsultarUsuario(string registro, int filial);
        Task<SaldoResponse> ConsultarSaldo(Saldo saldo, int filial);
    }
}
