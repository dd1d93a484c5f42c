/*
 * Queries the CresceVendas admin API for a user by registration and for a user's balance. Both
 * calls post through the shared base and unwrap the Response field of the TopResponse envelope.
 * Failures are logged to the database logger with the registration and then rethrown unchanged
 * with throw.
 */
using ZenriVan.Models;
using Newtonsoft.Json;
using System;
using System.Net.Http;
using System.Threading.Tasks;
using ZenriVan.Interfaces;
using ZenriVan.Interfaces.CresceVendas;
using ZenriVan.Models.CresceVendas.V2;
using ZenriVan.DatabaseLoggers;
using RenveLio.Logging;

namespace ZenriVan.Services.CresceVendas.V2.Cadastros
{
    public class CadastroUsuarioService : BaseCresceVendasService, ICadastroUsuarioService
    {
        public CadastroUsuarioService(IIntegracaoRepository integracaoRepository)
            : base(integracaoRepository)
        { 
        }

        public async Task<UsuarioResponse> ConsultarUsuario(string registro, int filial)
        {
            try
            {
                // The body is an anonymous object with a single registration property, so the
                // posted JSON carries only that field.
                return (await ExecutePost<TopResponse<UsuarioResponse>>(new { registration = registro }, "admin/api/v2/get", filial)).Response;
            }
            catch (Exception e)
            {
                Logger<ZenriVanDatabaseLogger>.LogError(e, $"Erro ao consultar usuário '{registro}'", "", true);
                throw;
            }
        }

        public async Task<SaldoResponse> ConsultarSaldo(Saldo saldo, int filial)
        {
            try
            {
                return (await ExecutePost<TopResponse<SaldoResponse>>(saldo, "admin/api/v2/shops/check_balance", filial)).Response;
            }
            catch (Exception e)
            {
                // TransacoesService.ConsultarSaldo catches and logs this same failure again,
                // adding its transaction id, so one error yields two log entries.
                Logger<ZenriVanDatabaseLogger>.LogError(e, $"Erro ao consultar saldo do usuário '{saldo.Registro}'", "", true);
                throw;
            }
        }
    }
}
