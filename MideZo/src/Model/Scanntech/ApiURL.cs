/*
 * Builds endpoint URLs for the Scanntech API. Template overloads fill placeholders in a
 * caller-supplied path, and each one calls the overload with fewer parameters before replacing one
 * more placeholder. Sales and daily-closing builders choose a route by config.VersaoApi. Stock and
 * product builders join config.BaseUrl, config.CodigoEmpresa and a fixed path. The two
 * price-region builders first read a path from the scanntech_urls table and fall back to a fixed
 * path. Several builders return an empty string when the API version is not recognised, so callers
 * need to check for that.
 */
using System;
using LinearMonitorCommons.DB;

namespace MideZo.Model.Scanntech
{
    public static class ApiURL
    {
        /// <summary>
        /// When toLower is true, the whole URL is lowercased before "{idempresa}" is replaced, so
        /// "{IdEmpresa}" also matches; for example "/A/{IdEmpresa}" with 15 gives "/a/15". When it
        /// is false, only the exact lowercase placeholder is replaced and the rest of the URL keeps
        /// its case.
        /// </summary>
        public static string ScanntechUrl(string url, long idEmpresa, bool toLower = true)
        {
            if (toLower)
                url = url.ToLower().Replace("{idempresa}", Convert.ToString(idEmpresa));
            else
                url = url.Replace("{idempresa}", Convert.ToString(idEmpresa));

            return url;
        }

        public static string ScanntechUrl(string url, long idEmpresa, long codigoProduto, bool toLower = true)
        {
            // Any lowercasing happens in the inner call, so when toLower is false,
            // "{codigoproduto}" must already be lowercase in the template.
            url = ScanntechUrl(url, idEmpresa, toLower).Replace("{codigoproduto}", Convert.ToString(codigoProduto));

            return url;
        }

        public static string ScanntechUrl(string url, long idEmpresa, long codigoProduto, string codigoBarra, bool toLower = true)
        {
            // Chains through the product overload, so "{idempresa}" and "{codigoproduto}" are
            // filled before "{codigobarra}".
            url = ScanntechUrl(url, idEmpresa, codigoProduto, toLower).Replace("{codigobarra}", Convert.ToString(codigoBarra));

            return url;
        }

        /// <summary>
        /// This overload is chosen over the barcode overload when the fourth argument is a long
        /// rather than a string.
        /// </summary>
        public static string ScanntechUrl(string url, long idEmpresa, long codigoProduto, long idLocal, bool toLower = true)
        {
            url = ScanntechUrl(url, idEmpresa, codigoProduto, toLower).Replace("{idlocal}", Convert.ToString(idLocal));

            return url;
        }

        public static string ScanntechUrlPromocao(string url, long idEmpresa, long idLocal, string estadoPromocao, bool toLower = false)
        {
            // Passes 0 as the product code; the promotion templates below have no
            // "{codigoproduto}", so that value never appears. Because toLower defaults to false,
            // mixed-case segments such as "promocionesConLimitePorTicket" and the estado value
            // keep their capitals.
            url = ScanntechUrl(url, idEmpresa, 0, idLocal, toLower).Replace("{estado}", estadoPromocao);
            return url;
        }

        public static string ScanntechUrlPromocaoComLimite()
        {
            //Com V2 a url da promoção tem apenas mais a flag de alteração de limite e foi removida de forma que o seguinte método não deve ser utilizado
            return "/pmkt-rest-api/minoristas/{idempresa}/locales/{idlocal}/promocionesConLimitePorTicket?estado={estado}";
        }

        public static string ScanntechUrlPromocao()
        {
            // All placeholders are lowercase, so ScanntechUrlPromocao can fill them even without
            // lowercasing.
            return "/pmkt-rest-api/v2/minoristas/{idempresa}/locales/{idlocal}/promociones?estado={estado}";
        }

        public static string ScanntechUrlVenda(
            long idEmpresa,
            long idLocalScanntech,
            int caixa,
            ScanntechConfig config)
        {
            string URL;
            string rota = config.BaseUrl;

            // An empty VersaoApi is treated the same as "v2.0". Any value other than "v2.0", "" or
            // "v3.0" returns "".
            if (config.VersaoApi == "v2.0" || config.VersaoApi == "")
            {
                // rota is interpolated first, then string.Format fills {0} to {2}; for example,
                // empresa 1, local 2 and caixa 3 give BaseUrl +
                // "/products.apibackendv2.rest.server/api/minoristas/1/locales/2/cajas/3/movimientos".
                URL = string.Format($"{rota}" + "/products.apibackendv2.rest.server/api/minoristas/{0}/locales/{1}/cajas/{2}/movimientos", idEmpresa, idLocalScanntech, caixa);
            }
            else if (config.VersaoApi == "v3.0")
            {
                URL = string.Format($"{rota}" + "/api-minoristas/api/v2/minoristas/{0}/locales/{1}/cajas/{2}/movimientos", idEmpresa, idLocalScanntech, caixa);
            }
            else
                URL = "";

            return URL;
        }

        public static string ScanntechUrlVendaFechamentoDiario(
            long idEmpresa,
            long idLocalScanntech,
            string caixa,
            ScanntechConfig config)
            {
                string URL;
                string rota = config.BaseUrl;

                // Uses the same version choice as ScanntechUrlVenda, but caixa is a string here
                // and the path ends in cierresDiarios.
                if (config.VersaoApi == "v2.0" || config.VersaoApi == "")
                {
                    URL = string.Format($"{rota}" + "/products.apibackendv2.rest.server/api/minoristas/{0}/locales/{1}/cajas/{2}/cierresDiarios", idEmpresa, idLocalScanntech, caixa);

                }
                else if (config.VersaoApi == "v3.0")
                {
                    URL = string.Format($"{rota}" + "/api-minoristas/api/v2/minoristas/{0}/locales/{1}/cajas/{2}/cierresDiarios", idEmpresa, idLocalScanntech, caixa);

                }
                else
                    URL = "";

                return URL;
            }

        public static string ScanntechUrlVendaFechamentoPromocao(
            long idEmpresa,
            long idLocalScanntech,
            string caixa)
        {
            // Builds its own config instead of taking one, and always uses the v2 backend route
            // whatever VersaoApi holds.
            ScanntechConfig config = new ScanntechConfig(0);
            return string.Format($"{config.BaseUrl}" + "/products.apibackendv2.rest.server/api/minoristas/{0}/locales/{1}/cajas/{2}/cierresPromociones", idEmpresa, idLocalScanntech, caixa);
        }

        public static string ScanntechStockUrlDeposito(ScanntechConfig config, string CodigoDeposito)
        {

            // A code of "0" selects the list of all store warehouses. Any other code is appended
            // as a single warehouse id.
            if (CodigoDeposito == "0")
            {
                return string.Format("{0}/api-stock/v2/companies/{1}/store-warehouses", config.BaseUrl, config.CodigoEmpresa);
            }


            return string.Format("{0}/api-stock/v2/companies/{1}/store-warehouses/{2}", config.BaseUrl, config.CodigoEmpresa, CodigoDeposito);
        }
        public static string ScanntechStockUrlProduto(ScanntechConfig config, int filial)
        {

            // Here filial fills the stores segment, while the stock builders below put it in the
            // warehouses segment.
            return string.Format("{0}/api-products/v1/companies/{1}/stores/{2}/products", config.BaseUrl, config.CodigoEmpresa, filial);
        }

        public static string ScanntechStockUrlEmbalagens(ScanntechConfig config, int filial)
        {

            // The batch path differs from ScanntechStockUrlEmbalagensExcluir only by its trailing
            // "/batch".
            return string.Format("{0}/api-stock/v2/companies/{1}/warehouses/{2}/packages/batch", config.BaseUrl, config.CodigoEmpresa, filial);
        }

        public static string ScanntechStockUrlEmbalagensExcluir(ScanntechConfig config, int filial)
        {

            return string.Format("{0}/api-stock/v2/companies/{1}/warehouses/{2}/packages", config.BaseUrl, config.CodigoEmpresa, filial);
        }

        public static string ScanntechStockUrlEstoques(ScanntechConfig config, int filial)
        {

            return string.Format("{0}/api-stock/v2/companies/{1}/warehouses/{2}/stock", config.BaseUrl, config.CodigoEmpresa, filial);
        }
        
        public static string ScanntechUrlGetPrecoRegiaoLojas(ScanntechConfig config)
        {

            // The using blocks dispose the reader and the connection even when the method returns
            // early from inside them.
            using (var conexao = DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
            {
                using (var reader = EvneNex.DB.DBHelper.RecuperaReader(
                "SELECT url from scanntech_urls WHERE entidade_integracao = 12 AND operacao = 4", conexao))
                {
                    // Only the first row is read. With no row, control falls through to the fixed
                    // path below.
                    if (reader.Read())
                    {
                        var urlMercado = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "url");

                        // Only "{company-id}" is replaced, and the stored path is appended
                        // directly to BaseUrl with no separator added.
                        urlMercado = urlMercado.Replace("{company-id}", Convert.ToString(config.CodigoEmpresa));

                        return string.Format("{0}{1}", config.BaseUrl, urlMercado);
                    }
                }
            }

            // Fallback used when scanntech_urls has no matching row.
            return string.Format("{0}/api-consultas-mercado/api/v3/company/{1}/market", config.BaseUrl, config.CodigoEmpresa);
        }
        public static string ScanntechUrlGetPrecoRegiaoProdutos(ScanntechConfig config)
        {
            
            using (var conexao = DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
            {
                // Same lookup as the stores version; only the entidade_integracao value and the
                // fallback path ending in "prices" differ.
                using (var reader = EvneNex.DB.DBHelper.RecuperaReader(
                "SELECT url from scanntech_urls WHERE entidade_integracao = 13 AND operacao = 4", conexao))
                {
                    if (reader.Read())
                    {
                        var urlMercado = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "url");

                        urlMercado = urlMercado.Replace("{company-id}", Convert.ToString(config.CodigoEmpresa));

                        return string.Format("{0}{1}", config.BaseUrl, urlMercado);
                    }
                }
            }

            return string.Format("{0}/api-consultas-mercado/api/v3/company/{1}/prices", config.BaseUrl, config.CodigoEmpresa);
        }

      
        public static string ScanntechUrlGetReenvioVenda(ScanntechConfig config, int idLocal)
        {
            string URL = "";

            // Only "v3.0" has a resend route; any other version returns "".
            if (config.VersaoApi == "v3.0")
            {
                URL = string.Format("{0}/api-minoristas/api/v2/minoristas/{1}/locales/{2}/solicitudes/movimientos", config.BaseUrl, config.CodigoEmpresa, idLocal);
            }

            return URL;
        }
        public static string ScanntechUrlGetReenvioFechamento(ScanntechConfig config, int idLocal)
        {
            string URL = "";

            if (config.VersaoApi == "v3.0")
            {
                // Same rule as ScanntechUrlGetReenvioVenda, with the path ending in
                // cierresDiarios.
                URL = string.Format("{0}/api-minoristas/api/v2/minoristas/{1}/locales/{2}/solicitudes/cierresDiarios", config.BaseUrl, config.CodigoEmpresa, idLocal);
            }

            return URL;
        }
    }
}
