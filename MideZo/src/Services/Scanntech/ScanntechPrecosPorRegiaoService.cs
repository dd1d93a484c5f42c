/*
 * Rebuilds the local Scanntech region tables from two API calls. It first clears the run log and
 * fetches markets with their stores. If none come back, it stops before any table is created.
 * Otherwise each store becomes a row in one temporary table. Price pages are then fetched by
 * cursor, matched to stores by market id, and written page by page to a second temporary table.
 * Only after every page succeeds are the live tables emptied and refilled from the temporary ones,
 * and the temporary tables dropped.
 */
using MideZo.Interfaces.Scanntech;
using MideZo.Model;
using MideZo.Model.Scanntech;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;
using EvneNex;
using EvneNex.Interface;

namespace MideZo.Services.Scanntech
{
    public class ScanntechPrecosPorRegiaoService : IScanntechPrecosPorRegiaoService
    {

        private readonly IDalController _dalController;
        private readonly IFiltrosController _filtrosController;

        /// <summary>
        /// The dependencies are resolved from the service locator when the object is built, so they
        /// must already be registered at that point.
        /// </summary>
        public ScanntechPrecosPorRegiaoService()
        {
            _dalController = ServiceInjector.RecuperaServico<IDalController>();
            _filtrosController = ServiceInjector.RecuperaServico<IFiltrosController>();
        }

        public async Task ProcessarScanntechPrecosPorRegiaoAsync(ScanntechConfig scanntechConfig)
        {

            // Clearing the log first means the log lines written below describe only this run.
            ScanntechPrecoRegiaoLog.LimparTabelaDeLog();

            // Passo 1: Obter todas as lojas de todos os mercados
            var mercados = await ObterRegioesComLojasAsync(scanntechConfig);

            // Null covers a JSON body of `null`. An empty list means no markets. Either way the
            // live tables keep their previous contents.
            if (mercados == null || !mercados.Any())
            {
                return;
            }

            ScanntechPrecoRegiaoLog.RegistrarLog($"Consulta de regiões retornou {mercados.Count} cadastro(s)");

            // The generated name is passed to every ScanntechRegiaoLoja below and later to the
            // copy and drop queries.
            string nomeTabTempRegiaoLoja = ScanntechRegiaoLoja.CriaTabelaTemporariaRegiaoLojas();

            ScanntechPrecoRegiaoLog.RegistrarLog($@"Realizado a criação da tabela temporária {nomeTabTempRegiaoLoja} para armazenar os registros de regiões e lojas durante o processamento.");

            var listaDeLojas = new List<ScanntechRegiaoLoja>();

            // Flattens markets into one row per store. For example, a market with three stores
            // yields three rows sharing its MarketId, each with an Emp_Cod looked up from the
            // store's Tin.
            foreach (var mercado in mercados)
            {
                foreach (var loja in mercado.Stores)
                {
                    listaDeLojas.Add(new ScanntechRegiaoLoja(nomeTabTempRegiaoLoja)
                    {
                        Market_Id = mercado.MarketId,
                        Emp_Cod = Empresa.ObterCodigo(loja.Tin),
                        Company_Id = loja.CompanyId,
                        Store_Id = loja.StoreId,
                        Gid = loja.Gid,
                        Tin = loja.Tin,
                    });
                }
            }

            if (listaDeLojas.Any())
            {
                foreach (var regiao in listaDeLojas)
                {
                    // Each store row is written on its own into the temporary table named in its
                    // constructor.
                    regiao.Gravar();
                }
            }

            ScanntechPrecoRegiaoLog.RegistrarLog($"Gravação das regiões e lojas retornadas pela API realizada na tabela temporária {nomeTabTempRegiaoLoja}");

            string nomeTabTempPrecoRegiao = ScanntechPrecoRegiao.CriaTabelaTemporariaPrecoRegiao();

            ScanntechPrecoRegiaoLog.RegistrarLog($@"Realizado a criação da tabela temporária {nomeTabTempPrecoRegiao} para armazenar os registros de preços e regiões durante o processamento.");

            //Passo 2 executando chamadas a API para buscar os preços da região
            await ProcessarPrecosPorRegiaoAsync(scanntechConfig, listaDeLojas, nomeTabTempPrecoRegiao);

            // This runs only after every price page has been stored. An exception from either API
            // call ends the run before this point and leaves the live tables as they were.
            AtualizaTabelas(nomeTabTempRegiaoLoja, nomeTabTempPrecoRegiao);

            ScanntechPrecoRegiaoLog.RegistrarLog($@"Realizada atualização das tabelas scanntech_regiao_lojas e scanntech_precos_regiao");

            ApagaTabelasTemporarias(nomeTabTempRegiaoLoja, nomeTabTempPrecoRegiao);

            ScanntechPrecoRegiaoLog.RegistrarLog($@"Exclusão das tabelas temporárias {nomeTabTempRegiaoLoja} e {nomeTabTempPrecoRegiao}");

        }

        /// <summary>
        /// Sends one GET with Basic authentication. A success response is deserialized with
        /// System.Text.Json. Any other status throws with the status code and the response body.
        /// </summary>
        private async Task<List<MScanntechMarketResponseDTO>> ObterRegioesComLojasAsync(ScanntechConfig scanntechConfig)
        {
            string url = ApiURL.ScanntechUrlGetPrecoRegiaoLojas(scanntechConfig);

            using (var httpClient = new HttpClient())
            {
                // Basic credentials are "user:password" in UTF-8, then Base64. For example, "a"
                // and "b" give "a:b", which becomes "YTpi".
                string basicAuthBase64 = Convert.ToBase64String(Encoding.UTF8.GetBytes($"{scanntechConfig.Usuario}:{scanntechConfig.Senha}"));
                httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic", basicAuthBase64);

                var response = await httpClient.GetAsync(url).ConfigureAwait(false);

                if (response.IsSuccessStatusCode)
                {
                    string responseContent = await response.Content.ReadAsStringAsync();

                    return JsonSerializer.Deserialize<List<MScanntechMarketResponseDTO>>(responseContent);
                }
                else
                {
                    string responseContent = await response.Content.ReadAsStringAsync();
                    throw new Exception($"Erro ao consultar mercados Scanntech. Status: {(int)response.StatusCode}. Retorno: {responseContent}");
                }
            }
        }

        /// <summary>
        /// Walks the price endpoint page by page with the same client and header. Each page is
        /// saved before the next request, so only one page of prices is held in memory.
        /// </summary>
        private async Task ProcessarPrecosPorRegiaoAsync(ScanntechConfig scanntechConfig, List<ScanntechRegiaoLoja> listaDeLojas, string tabelaTempPrecoRegiao)
        {
            // A null cursor makes the first request carry no cursor parameter.
            string nextCursor = null;
            string basicAuthBase64 = Convert.ToBase64String(Encoding.UTF8.GetBytes($"{scanntechConfig.Usuario}:{scanntechConfig.Senha}"));

            using (var httpClient = new HttpClient())
            {
                httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic", basicAuthBase64);

                do
                {
                    // The first URL ends in "?limit=100". Later URLs end in "?limit=100&cursor="
                    // followed by the cursor from the previous page.
                    string url = ApiURL.ScanntechUrlGetPrecoRegiaoProdutos(scanntechConfig) + $"?limit=100" + (nextCursor != null ? $"&cursor={nextCursor}" : "");

                    var response = await httpClient.GetAsync(url).ConfigureAwait(false);

                    if (response.IsSuccessStatusCode)
                    {
                        string responseContent = await response.Content.ReadAsStringAsync();

                        var pricePageResponse = JsonSerializer.Deserialize<ScanntechPricePageResponseDTO>(responseContent);

                        if (pricePageResponse?.Prices != null)
                        {

                            // This is an inner join on market id. Prices for a market with no
                            // stores are dropped. A price for a market with three stores produces
                            // three rows, one per store, each carrying that store row's Id.
                            pricePageResponse.Prices.Join(
                                    listaDeLojas,
                                    produto => produto.MarketId,
                                    regiaoLoja => regiaoLoja.Market_Id,
                                    (produto, regiaoLoja) => new { Regiao = regiaoLoja, ProdutoPreco = produto })
                                .ToList()
                                .ForEach(x =>
                                {
                                    // The empty table name is enough here because these rows are
                                    // saved through GravarListaDePrecos, which receives the table
                                    // name directly.
                                    x.Regiao.PrecosRegiao.Add(new ScanntechPrecoRegiao("")
                                    {
                                        Id = x.Regiao.Id,
                                        Barcode = x.ProdutoPreco.Barcode,
                                        Description = x.ProdutoPreco.Description,
                                        Price_Avg = x.ProdutoPreco.Stats.PriceAvg,
                                        Price_Median = x.ProdutoPreco.Stats.PriceMedian,
                                        Price_Min = x.ProdutoPreco.Stats.PriceMin,
                                        Price_Max = x.ProdutoPreco.Stats.PriceMax,
                                        Price_Mode = x.ProdutoPreco.Stats.PriceMode,
                                        Quantity_Avg = x.ProdutoPreco.Stats.QuantityAvg,
                                        Data_Processamento = DateTime.Now,
                                    });
                                });

                            var listaPrecosRegiao = listaDeLojas.SelectMany(x => x.PrecosRegiao).ToList();
                            if (listaPrecosRegiao.Any())
                            {
                                ScanntechPrecoRegiao.GravarListaDePrecos(tabelaTempPrecoRegiao, listaPrecosRegiao);
                                ScanntechPrecoRegiaoLog.RegistrarLog($"Gravados {listaPrecosRegiao.Count} registros de preços na tabela temporária {tabelaTempPrecoRegiao}.");
                            }
                            // Clearing after each page stops the next page from writing this
                            // page's rows again.
                            listaDeLojas.ForEach(l => l.PrecosRegiao.Clear());
                        }
                        // A missing or empty NextCursor ends the loop. A page with null Prices is
                        // skipped, but its cursor is still followed.
                        nextCursor = pricePageResponse?.NextCursor;
                    }
                    else
                    {
                        string responseContent = await response.Content.ReadAsStringAsync();
                        throw new Exception($"Erro ao consultar preços Scanntech. Status: {(int)response.StatusCode}. Retorno: {responseContent}");
                    }
                }
                while (!string.IsNullOrEmpty(nextCursor));
            }

        }

        /// <summary>
        /// Prices are deleted before stores and stores inserted before prices. SELECT * needs each
        /// temporary table to have the same columns, in the same order, as its live table.
        /// </summary>
        private void AtualizaTabelas(string nomeTabTempRegiaoLoja, string nomeTabTempPrecosRegiao)
        {
            BaseModel.ExecutaQuery("DELETE FROM scanntech_precos_regiao");
            BaseModel.ExecutaQuery("DELETE FROM scanntech_regiao_lojas");
            BaseModel.ExecutaQuery($@"INSERT into scanntech_regiao_lojas SELECT * from {nomeTabTempRegiaoLoja}");
            BaseModel.ExecutaQuery($@"INSERT into scanntech_precos_regiao SELECT * from {nomeTabTempPrecosRegiao}");
        }

        /// <summary>
        /// The drops run after the copy, so the temporary data stays available until the live
        /// tables are filled.
        /// </summary>
        private void ApagaTabelasTemporarias(string nomeTabTempRegiaoLoja, string nomeTabTempPrecosRegiao)
        {
            BaseModel.ExecutaQuery($"DROP TABLE {nomeTabTempPrecosRegiao}");
            BaseModel.ExecutaQuery($"DROP TABLE {nomeTabTempRegiaoLoja}");
        }



    }
}
