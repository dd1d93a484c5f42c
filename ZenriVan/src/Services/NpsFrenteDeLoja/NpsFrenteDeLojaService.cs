/*
 * Passes a list of NpsFrenteDeLoja records straight to the injected repository and returns the
 * repository's boolean result. There is no validation or exception handling here, so repository
 * errors reach the caller.
 */
using System.Collections.Generic;
using ZenriVan.Interfaces.NpsFrenteDeLoja;
using ZenriVan.Models.NpsFrenteDeLoja;

namespace ZenriVan.Services.NpsFrenteDeLoja
{
    public class NpsFrenteDeLojaService : INpsFrenteDeLojaService
    {
        private readonly INpsFrenteDeLojaRepository _NpsFrenteDeLojaRepository;
        public NpsFrenteDeLojaService(INpsFrenteDeLojaRepository repository)
        {
            _NpsFrenteDeLojaRepository = repository;
        }

        public bool ConcluirTransacao(List<ZenriVan.Models.NpsFrenteDeLoja.NpsFrenteDeLoja> listaNps)
        {
            return _NpsFrenteDeLojaRepository.AdicionarTransacao(listaNps);
        }
    }
}
