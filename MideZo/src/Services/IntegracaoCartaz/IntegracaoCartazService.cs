/*
 * Sends posters waiting for integration to the DS poster service and stores the link that comes
 * back. For each enabled DS registration, it loads the branch's company record and reads that
 * branch's waiting posters together with their items. It then builds one payload per poster, posts
 * it, and marks the row as redirected with the link and the current time. The filter controller is
 * a single field that is cleared and refilled before each query, so calls that interleave on one
 * instance would mix their filters.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using MideZo.Interfaces.IntegracaoCartaz.IntegracaoDS;
using MideZo.Model;
using MideZo.Model.IntegracaoCartaz;
using MideZo.Model.IntegracaoCartaz.IntegracaoDS;
using MideZo.Services.IntegracaoCartaz.IntegracaoDS;
using LinearMonitorCommons.Model;
using EvneNex;
using EvneNex.Interface;

namespace MideZo.Services.IntegracaoCartaz
{
    public class IntegracaoCartazService : IIntegracaoCartazService
    {
        private readonly IDalController _dalController;
        private readonly IFiltrosController _filtrosController;
        private readonly IIntegracaoDSService _integracaoDSService;

        public IntegracaoCartazService()
        {
            // Both controllers come from the service injector, while the DS service is created
            // directly.
            _dalController = ServiceInjector.RecuperaServico<IDalController>();
            _filtrosController = ServiceInjector.RecuperaServico<IFiltrosController>();
            _integracaoDSService = new IntegracaoDsService();
        }

        /// <summary>
        /// Runs a hand-built UPDATE for one poster row. Single quotes in the URL are doubled to
        /// stay inside the SQL literal, and a blank URL leaves the url column as it was. Example:
        /// id 5, status 2 and url a'b give UPDATE integracao_cartaz SET status = 2 , url = 'a''b',
        /// data_integracao = '…' WHERE id = 5.
        /// </summary>
        private void AtualizarRegistroCartaz(long idCartaz, int statusNovo, string urlRedirecionamento = "")
        {
            string query = $"UPDATE integracao_cartaz SET status = {statusNovo}";

            if (!string.IsNullOrWhiteSpace(urlRedirecionamento))
            {
                query += $" , url = '{urlRedirecionamento.Replace("'", "''")}'";
            }

            // Uses local time in a fixed year-month-day, 24-hour format.
            query += $", data_integracao = '{DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")}'";

            query += $" WHERE id = {idCartaz}";
            
            BaseModel.ExecutaQuery(query);
        }

        /// <summary>
        /// Loads the posters matching the criterion, then fetches all of their items in one second
        /// query and attaches them. The early return on an empty list also keeps the IN clause from
        /// being empty.
        /// </summary>
        private async Task<List<MIntegracaoCartaz>> ObterListaCartazesAsync(string criterio = "")
        {
            _filtrosController.Clear();
            _filtrosController.Tabela("integracao_cartaz");
            _filtrosController.Where(criterio);

            var listaDeCartazes = await _dalController.RecuperaListaAsync<MIntegracaoCartaz>(_filtrosController);

            if (!listaDeCartazes.Any())
            {
                return listaDeCartazes;
            }

            var idsCartazes = listaDeCartazes.Select(x => x.Id).ToList();

            _filtrosController.Clear();
            _filtrosController.Tabela("integracao_cartaz_itens");
            // ORDER BY rides inside the where text. GroupBy keeps source order within each group,
            // so every poster's items stay sorted by description.
            _filtrosController.Where($"id_cod_integracao IN ({string.Join(",", idsCartazes)}) ORDER BY descricao_produto");
            
            // Items are bucketed by parent id. For example, items for ids 7, 7 and 9 give 7 → two
            // items and 9 → one item.
            var itensAgrupados = (await _dalController.RecuperaListaAsync<MIntegracaoCartazItens>(_filtrosController))
                                .GroupBy(x => x.Id_Cod_Integracao)
                                .ToDictionary(x => x.Key, x => x.ToList());

            foreach (var cartaz in listaDeCartazes)
            {
                if (itensAgrupados.TryGetValue(cartaz.Id, out var itensDoCartaz))
                {
                    cartaz.Itens = itensDoCartaz;
                }
                else
                {
                    // A poster with no items gets an empty list instead of null, so payload
                    // building can enumerate it without a check.
                    cartaz.Itens = new List<MIntegracaoCartazItens>();
                }
            }

            return listaDeCartazes;
        }

        /// <summary>
        /// Only the DS poster type is handled; any other value throws ArgumentOutOfRangeException
        /// before anything is read.
        /// </summary>
        public async Task ProcessarIntegracaoCartazAsync(EnumIntegracao tipoIntegracao, List<Integracao> cadastrosIntegracao)
        {
            switch (tipoIntegracao)
            {
                case EnumIntegracao.IntegracaoDsCartaz:

                    foreach (var cadastroIntegracao in cadastrosIntegracao)
                    {
                        if (!cadastroIntegracao.Habilitado)
                        {
                            continue;
                        }

                        var filial = Empresa.ObterCadastroEmpresa(cadastroIntegracao.Filial, null);

                        // Selects the waiting posters of this branch by the company code from the
                        // loaded record.
                        var listaDeCartazesParaIntegracao = await ObterListaCartazesAsync($"status = {(int)EnumStatusCartoes.AGUARDANDO} AND filial = {filial.Codigo}");

                        foreach (var cartaz in listaDeCartazesParaIntegracao)
                        {
                            var payload = _integracaoDSService.MontarObjetoPayload(Convert.ToInt32(cadastroIntegracao.IdCliente), filial.Codigo, cartaz.Tipo_Cartaz, cartaz.Itens, cartaz.Titulo, cadastroIntegracao.Usuario, filial.Emp_Fantasia, filial.Emp_Cgc);
                            // A failed send throws and ends the whole run. Posters already sent
                            // keep their updated status, and the rest stay waiting.
                            var linkCartaz = await _integracaoDSService.ProcessarEnvioAsync(payload, cadastroIntegracao.BaseUrl);
                            AtualizarRegistroCartaz(cartaz.Id, (int)EnumStatusCartoes.REDIRECIONADO, linkCartaz);
                        }
                    }

                    break;
                default:
                    throw new ArgumentOutOfRangeException(nameof(tipoIntegracao), tipoIntegracao, null);
            }
        }
    }
}
