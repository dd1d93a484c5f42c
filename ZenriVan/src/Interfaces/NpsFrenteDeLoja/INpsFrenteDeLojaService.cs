/*
 * Declares the service contract for handling lists of NpsFrenteDeLoja records.
 */
using System.Collections.Generic;
using ZenriVan.Models.NpsFrenteDeLoja;

namespace ZenriVan.Interfaces.NpsFrenteDeLoja
{
    public interface INpsFrenteDeLojaService
    {

        /// <summary>
        /// One bool reports the result for the whole list.
        /// </summary>
        bool ConcluirTransacao(List<Models.NpsFrenteDeLoja.NpsFrenteDeLoja> listaNps);
    }
}
