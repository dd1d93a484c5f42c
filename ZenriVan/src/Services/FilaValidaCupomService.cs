/*
 * Filters a batch of cupons, queuing the valid ones as pending for an integration and returning
 * the reason each rejected one was refused. A month-level check on the first cupom gates the whole
 * batch. After that, each cupom must exist as a processed sale and, when requested, be absent from
 * the sent queue for its date.
 */
using ZenriVan.Enums;
using ZenriVan.Interfaces;
using ZenriVan.Models;
using ZenriVan.Repositories;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZenriVan.Services
{
    public class FilaValidaCupomService: IFilaValidaCupomService
    {
        private readonly IFilaRepository<BaseCupom> _filaCupomRepository;

        public FilaValidaCupomService(IFilaRepository<BaseCupom> filaCupomRepository)
        {
            _filaCupomRepository = filaCupomRepository;
        }

        public int InserirItensValidosFilaPendentes(List<BaseCupom> dados, TipoIntegracao integracao, bool validaJaEnviado,
            out Dictionary<BaseCupom, string> invalidos)
        {
            try
            {
                // Assigned before any early return, so the out parameter is an empty dictionary
                // for an empty batch.
                invalidos = new Dictionary<BaseCupom, string>();

                if (dados.Count <= 0) return 0;

                var contagem = 0;
                var filaPendentes = _filaCupomRepository.CriarFila(TipoFila.pendentes, integracao, "cupons");

                using (var repository = new CupomValidatorRepository())
                {
                    // Only the first cupom's store and date are checked, so a mixed batch is
                    // judged by its first element. On failure every cupom is rejected with the
                    // same message and nothing is queued.
                    if (repository.MesContemVenda(dados.First().Loja, dados.First().DataHora) == false)
                    {
                        invalidos = dados.ToDictionary(x => x, x => "Mês não contém vendas processadas.");
                        return 0;
                    }

                    foreach (var item in dados)
                    {
                        // Sent queues are per date, so a repository is built from each cupom's
                        // DataHora to reach the sent queue for that date.
                        var repositoryFilaData = new FilaDinamicaRepository<BaseCupom>(item.DataHora);
                        var filaData = repositoryFilaData.CriarFila(TipoFila.enviados, integracao, "cupons");

                        // int.Parse throws FormatException on a non-numeric Rv, ending the loop
                        // with the earlier cupons already queued. A cupom rejected twice in one
                        // batch makes Add throw ArgumentException.
                        if (repository.VendaExiste(item.Loja, item.DataHora, item.Caixa, int.Parse(item.Rv)))
                        {
                            if (validaJaEnviado && _filaCupomRepository.ContemItem(filaData, item))
                            {
                                invalidos.Add(item, "Venda já foi enviada e não pode ser duplicada");
                                continue;
                            }

                            _filaCupomRepository.InserirItemFila(filaPendentes, item);
                            contagem++;
                        }
                        else
                        {
                            invalidos.Add(item, "Venda inexistente ou não processada");
                        }
                    }
                }

                return contagem;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
