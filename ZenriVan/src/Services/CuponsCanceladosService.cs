/*
 * Finds which of three fixed integration types have a configured integration and asks the
 * cancellations repository to create its triggers for just those.
 */
using ZenriVan.Enums;
using ZenriVan.Interfaces;
using ZenriVan.Models;
using System.Collections.Generic;
using System.Linq;

namespace ZenriVan.Services
{
    public class CuponsCanceladosService : ICuponsCanceladosService
    {
        private readonly ICuponsCanceladosRepository _repository;
        private readonly IIntegracaoRepository _integracaoRepository;
        public IReadOnlyList<TipoIntegracao> _integracoesPresentes = new List<TipoIntegracao>()
        {
            TipoIntegracao.CRESCEVENDAS,
            TipoIntegracao.MERCAFACIL,
            TipoIntegracao.IDEVER
        };

        public CuponsCanceladosService(ICuponsCanceladosRepository cancelamentosRepository,
            IIntegracaoRepository integracaoRepository)
        {
            _repository = cancelamentosRepository;
            _integracaoRepository = integracaoRepository;
        }

        public void CarregarEstrutura<T>() where T : IIntegracaoCredentials, new()
        {
            var buscarTodas = _integracaoRepository.Todos<T>(true);

            // A type is kept when any loaded integration's Nome equals its ToNomeIntegracao value.
            // The order follows the fixed list, and if none match, an empty list is still passed
            // to the repository.
            List<TipoIntegracao> filtrarPresentes = _integracoesPresentes.Where(p => buscarTodas.Any(p2=> p2.Nome == p.ToNomeIntegracao())).ToList();
            
            _repository.CriarTriggerCancelamentosIntegracao(filtrarPresentes);
        }
    }
}
