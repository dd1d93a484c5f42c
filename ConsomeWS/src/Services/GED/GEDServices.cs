/*
 * Reports and clears GED synchronization state for a store. The constructor reads the base URL
 * once from the wslinear_configuracoes row with habilitado = 1. RetornaDadosSincronizacao combines
 * two counts: the pending count returned by the web API for the given day, and the number of XML
 * files in the store's local queue folder. Sincronizados is left at its default of 0.
 * LimparArquivosFila deletes the same files that are counted.
 */
using ConsomeWS.Model;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using EvneNex.DB;
using EvneNex.Model;

namespace ConsomeWS.Services.GED
{
    internal class GEDServices
    {
        private string wsUrl = "";
        public GEDServices()
        {
            wsUrl = DBHelper.LerNome("wslinear_configuracoes", "habilitado = 1", "base_url", "C");
        }
        public DadosSincronizacao RetornaDadosSincronizacao(DateTime meseano, int filial)
        {
            var naoSincronizados = PendentesGED(filial, meseano);
            DadosSincronizacao obj = new DadosSincronizacao
            {
                NaoSincronizados = naoSincronizados,
                EmSincronizacao = EncontraArquivosEmSincronizacao(filial).Length
            };
            return obj;

        }

        private long PendentesGED(int filial, DateTime data)
        {
            // Normalizes the trailing separator and stores the result in the field, so it lasts
            // for later calls. A URL ending in a backslash has every backslash turned into a
            // forward slash; a URL with no trailing slash gets one added.
            if ((wsUrl.EndsWith(@"\")) && wsUrl != "")
            {
                wsUrl = wsUrl.Replace(@"\", "/");
            }
            else if (wsUrl.EndsWith(@"/") == false)
                wsUrl += @"/";

            var response = Http.Get(wsUrl + $"api/DadosNFCE/{filial}/{data.ToString("yyyy-MM-dd")}/000", new Dictionary<string, object>());
            //converte string response para Object dinâmico
            JObject jObject = Newtonsoft.Json.JsonConvert.DeserializeObject<JObject>(response);
            return (long)jObject["pendentesGED"];
        }

        private string[] EncontraArquivosEmSincronizacao(int filial)
        {
            // The queue folder sits beside the assembly, for example NFCe/PendenteEnvioGed/LJ007
            // for store 7. Its slashes are turned into backslashes.
            var fila = (Path.GetDirectoryName(Assembly.GetAssembly(typeof(GEDServices)).Location) + @"/NFCe/PendenteEnvioGed/LJ" + filial.ToString("000")).Replace("/", "\\");
            string[] arqSincronizando = null;
            // Only top-level files are counted whose full path contains both "NFe" and ".xml". A
            // missing folder gives an empty array, so the count is 0.
            if (Directory.Exists(fila))
                arqSincronizando =
                    Directory.GetFiles(fila, "*", SearchOption.TopDirectoryOnly)
                    .Where(x => x.Contains("NFe"))
                    .Where(y => y.Contains(".xml"))
                    .ToArray();
            else
                arqSincronizando = new string[0];
            return arqSincronizando;
        }

        public bool LimparArquivosFila(int filial)
        {
            try
            {
                var arqSincronizando = EncontraArquivosEmSincronizacao(filial);
                // Deletion stops at the first failure and the exception is rethrown. Files deleted
                // before the failure stay deleted.
                Array.ForEach(arqSincronizando, (x) =>
                {
                    File.Delete(x.Replace("\\", "/"));
                });
                return true;
            }
            catch (Exception)
            {
                throw;
            }


        }

    }



}
