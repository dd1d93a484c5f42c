/*
 * Builds version-check requests for the update service and reads the replies. Static factories on
 * ListaProjetostualizacao fill a list of AtualizacaoRequest entries, each with a product Id and a
 * version, and stamp it with the company id from DBHelper.RecuperaCnpj. The Recupera methods
 * serialize that list to JSON, POST it, and deserialize the reply into the same list type. A null
 * or empty reply gives null, or an empty string for the monitor update URL.
 * RecuperaDadosParaAtualizacao then flattens a reply into one path,id string.
 */
using MideZo.Core;
using MideZo.Core.Model;
using MideZo.Core.Model.Health;
using MideZo.Core.Modules.Tarefas;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Threading.Tasks;

namespace MideZo.Model.AtualizacaoAutomatica
{
    /// <summary>
    /// The DataMember names shape the JSON exchanged with the update server.
    /// </summary>
    [DataContract(Name = "produto")]
    public class AtualizacaoRequest
    {
        /// <summary>
        /// Product identifier within the list. The factories here use 1, 4, 6, 16, 27 and 41.
        /// </summary>
        [DataMember(Name = "id")]
        public int Id { get; set; }

        [DataMember(Name = "assembly_version")]
        public VersaoApp AssemblyVersion { get; set; }

        [DataMember(Name = "download_path")]
        public string DownloadPath { get; set; }

        [DataMember(Name = "dependencies")]
        public List<Dependencia> Dependencies { get; set; }

        /// <summary>
        /// Sets Dependencies to an empty list. The parameterless constructor leaves it null.
        /// </summary>
        public AtualizacaoRequest(System.Version version)
        {
            // Converts the plain System.Version into the VersaoApp type that is serialized as
            // assembly_version.
            this.AssemblyVersion = VersaoApp.Criar(version);
            this.Dependencies = new List<Dependencia>();
        }

        public AtualizacaoRequest() { }

        public static async Task<ListaProjetostualizacao> RecuperaVersaoDisponivelAsync()
        {
            var retorno = await HttpRequest.PostAsync(ApiURL.GetApplicationsUpdateUri(), BaseModel.ToJson(ListaProjetostualizacao.Todos()));
            if (string.IsNullOrEmpty(retorno)) return null;
            return BaseModel.DeserializeJSon<ListaProjetostualizacao>(retorno);
        }

        public static ListaProjetostualizacao RecuperaVersaoDisponivel()
        {
            string json = BaseModel.ToJson(ListaProjetostualizacao.Todos());
            var retorno = HttpRequest.Post(ApiURL.GetApplicationsUpdateUri(), json);
            if (string.IsNullOrEmpty(retorno)) return null;
            return BaseModel.DeserializeJSon<ListaProjetostualizacao>(retorno);
        }

        /// <summary>
        /// Sends a list the caller has built, such as one from ZenbeZo.
        /// </summary>
        public static ListaProjetostualizacao RecuperaVersaoDisponivelZenbeZo(ListaProjetostualizacao solution)
        {
            // Unlike the other two senders, the payload comes from the caller rather than from a
            // factory.
            string json = BaseModel.ToJson(solution);
            var retorno = HttpRequest.Post(ApiURL.GetApplicationsUpdateUri(), json);
            if (string.IsNullOrEmpty(retorno)) return null;
            return BaseModel.DeserializeJSon<ListaProjetostualizacao>(retorno);
        }

        /// <summary>
        /// Only the first solution's DownloadPath is used. If the response deserializes to null,
        /// the result is an empty string.
        /// </summary>
        public static string RecuperaUrlLinearMonitorUpdate()
        {
            string url = string.Empty;

            // Uses a different endpoint, GetMonitorUpdateUri, with a single-entry payload for Id
            // 27.
            string json = BaseModel.ToJson(ListaProjetostualizacao.LinearMonitorUpdate());
            var retorno = HttpRequest.Post(ApiURL.GetMonitorUpdateUri(), json);
            if (string.IsNullOrEmpty(retorno)) return url;

            // Deserializes with JsonConvert directly instead of BaseModel.DeserializeJSon, which
            // the other senders use.
            ListaProjetostualizacao dados = JsonConvert.DeserializeObject<ListaProjetostualizacao>(retorno);
            if (dados != null)
            {
                url = dados.Solutions[0].DownloadPath;
            }

            return url;
        }
    }

    [DataContract]
    public class Dependencia
    {
        [DataMember(Name = "download_path")]
        public string DownloadPath { get; set; }

        [DataMember(Name = "dependency_type")]
        public string DependecyType { get; set; }

        [DataMember(Name = "dependency_type_id")]
        public int DependecyTypeId { get; set; }

        [DataMember(Name = "version")]
        public int Version { get; set; }
    }

    [DataContract(Name = "produtos")]
    public class ListaProjetostualizacao
    {
        [DataMember(Name = "solutions")]
        public List<AtualizacaoRequest> Solutions { get; set; }

        [DataMember(Name = "company_id")]
        public string CompanyId { get; set; }

        public ListaProjetostualizacao()
        {
            // Starting with an empty list lets the factories call Add at once and lets
            // RecuperaDadosParaAtualizacao loop without a null check.
            this.Solutions = new List<AtualizacaoRequest>();
        }

        /// <summary>
        /// Always includes DorvaTro as Id 1, and the monitor as 41 or 6 depending on the cloud
        /// flag. WSLinear is added as 16 only when enabled, so the list has 2 or 3 entries.
        /// </summary>
        public static ListaProjetostualizacao Todos()
        {
            ListaProjetostualizacao solution = new ListaProjetostualizacao();
            AtualizacaoRequest atualizacao = new AtualizacaoRequest(Util.RecuperaVersaoDorvaTro());
            atualizacao.Id = 1;
            // Requests send an empty DownloadPath. The paths read later by
            // RecuperaUrlLinearMonitorUpdate and RecuperaDadosParaAtualizacao come from the
            // deserialized reply.
            atualizacao.DownloadPath = "";
            solution.Solutions.Add(atualizacao);

            // The monitor entry takes a ready VersaoApp from MonitorConfig.Versao instead of
            // converting a System.Version.
            var parametroMonitor = new MonitorConfig(-1);
            // Built with an object initializer, so Dependencies stays null for this entry.
            atualizacao = new AtualizacaoRequest { AssemblyVersion = parametroMonitor.Versao };

            // The cloud flag in the Ini settings decides which monitor product Id is queried.
            if (EvneNex.Repositorio.Ini.LinearCloud)
                atualizacao.Id = 41; //linear-monitor-cloud
            else
                atualizacao.Id = 6; //Linear Monitor

            atualizacao.DownloadPath = "";
            solution.Solutions.Add(atualizacao);

            var controleWSLinear = new EvneNex.Model.ConfiguracaoWSLinear();
            if (controleWSLinear.Habilitado)
            {
                atualizacao = new AtualizacaoRequest(LinearMonitorCommons.Helper.RecuperaVersaoWSLinear());
                atualizacao.Id = 16;//WsLinear
                atualizacao.DownloadPath = "";
                solution.Solutions.Add(atualizacao);
            }

            // CompanyId is set once on the list, so it covers every entry added above.
            solution.CompanyId = DBHelper.RecuperaCnpj();
            return solution;
        }

        public static ListaProjetostualizacao ZenbeZo()
        {
            ListaProjetostualizacao solution = new ListaProjetostualizacao();
            // Builds a single-entry list with Id 4, in the shape RecuperaVersaoDisponivelZenbeZo
            // accepts.
            AtualizacaoRequest atualizacao = new AtualizacaoRequest(Util.RecuperaVersaoZenbeZo());
            atualizacao.Id = 4; //ZenbeZo
            atualizacao.DownloadPath = "";
            solution.Solutions.Add(atualizacao);
            solution.CompanyId = DBHelper.RecuperaCnpj();
            return solution;
        }

        public static ListaProjetostualizacao LinearMonitorUpdate()
        {
            ListaProjetostualizacao solution = new ListaProjetostualizacao();
            AtualizacaoRequest atualizacao = new AtualizacaoRequest(new System.Version(1, 0, 0, 0));
            atualizacao.Id = 27; //Linear Monitor Update
            atualizacao.DownloadPath = "";
            solution.Solutions.Add(atualizacao);
            solution.CompanyId = DBHelper.RecuperaCnpj();
            return solution;
        }

        /// <summary>
        /// Concatenates "path,id;" per solution. Example: a.zip with Id 1 and b.zip with Id 6 give
        /// "a.zip,1;b.zip,6;". An empty list gives "".
        /// </summary>
        public string RecuperaDadosParaAtualizacao()
        {
            string dados = "";
            foreach (var atualizacao in this.Solutions)
                dados = string.Format("{0}{1},{2};", dados, atualizacao.DownloadPath, atualizacao.Id);

            return dados;
        }
    }
}
