/*
 * Declares saving a list of NPS entries in one call that returns a bool, and reading the table
 * name.
 */
using ZenriVan.Models.NpsFrenteDeLoja;
using System.Collections.Generic;

namespace ZenriVan.Interfaces.NpsFrenteDeLoja
{
    public interface INpsFrenteDeLojaRepository
    {
        bool AdicionarTransacao(List<Models.NpsFrenteDeLoja.NpsFrenteDeLoja> listaNps);

        string TabelaNpsFrenteDeLoja();
    }
}
