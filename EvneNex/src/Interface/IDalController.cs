/*
 * Declares generic entity reads, either by table name and criterion or through an
 * IFiltrosController.
 */
using MideZo.Models.ConcentradorNet;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace EvneNex.Interface
{
    public interface IDalController
    {
        /// <summary>
        /// The criterioQuery default differs: an empty string for lists, null for single objects.
        /// </summary>
        Task<List<TEntidade>> RecuperaListaAsync<TEntidade>(string nomeTabela, string criterioQuery = "", bool distinct = false);
        Task<List<TEntidade>> RecuperaListaAsync<TEntidade>(IFiltrosController dalFiltros);
        TEntidade RecuperaObjeto<TEntidade>(string nomeTabela, string criterioQuery = null);
        TEntidade RecuperaObjeto<TEntidade>(IFiltrosController dalFiltros);
    }
}
