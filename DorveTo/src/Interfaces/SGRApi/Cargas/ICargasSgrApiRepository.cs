using System.Data;
using System.Threading.Tasks;
using DorveTo.Enuns.SGRApi;

namespace DorveTo.Interfaces.SGRApi.Cargas
{
    public interface ICargasSgrApiRepository
    {
        Task<DataSet> CargasSgrApi(EtipoCarga etipoCarga, string cnpj = "1");
        Task<DataSet> DataUltExportacao(string cnpj = "1");
    }
}
