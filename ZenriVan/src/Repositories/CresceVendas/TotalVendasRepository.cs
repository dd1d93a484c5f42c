/*
 * Totals a store's tipo 1 sales for one day from its monthly sale log, and records export attempts
 * in the control entry named by NOME_CONTROLE, which the constructor creates through
 * ControleRepository each time an instance is built.
 */
using EvneNex.DB;
using ZenriVan.Interfaces.CresceVendas;
using ZenriVan.Models;
using ZenriVan.Models.CresceVendas.V2;
using ZenriVan.Services;
using System;

namespace ZenriVan.Repositories.CresceVendas
{
    public class TotalVendasRepository : ITotalVendasRepository
    {
        private const string NOME_CONTROLE = "crescevendas_controle_totalvendas";
        private readonly NomesTabelaService _tabelas;
        private readonly ControleRepository _controleRepository;

        public TotalVendasRepository()
        {
            _tabelas = new NomesTabelaService();
            _controleRepository = new ControleRepository();

            _controleRepository.CriarControle(NOME_CONTROLE);
        }

        public TotalVendas CarregarTotal(DateTime data, int filial)
        {
            var tabela = _tabelas.TabelaLogVenda(filial, data);
            using (var conn = DBHelper.ConexaoBD())
            {
                // A missing log table yields an empty total carrying the date instead of a query
                // error.
                if (!DBHelper.TabelaExistente(tabela, conn))
                    return TotalVendas.EmptyComData(data);

                // Counts rows with tipo 1 and sums total minus discount plus surcharge; without
                // GROUP BY the aggregate returns one row, and IFNULL turns an empty day into
                // zeros. Two rows of 10.00 and 5.50 with a 1.00 discount give quantity 2 and total
                // 14.50.
                var comando = $@"select IFNULL(count(cupom),0) as quantity, IFNULL(sum(total-desconto+acrescimo),0) as total, data from {tabela} " +
                              $@"where data = '{data:yyyy-MM-dd}' and tipo = 1";


                var select = DBHelper.RecuperaReader(comando, conn);

                if (!select.Read())
                    return TotalVendas.EmptyComData(data);

                var totalVendas = new TotalVendas()
                {
                    Data = data,
                    Quantity = (long)select["quantity"],
                    Total = Math.Round((decimal)select["total"], 2)
                };

                return totalVendas;
            }
        }

        public bool AtualizaControle(int filial, DateTime data, bool possuiErro, string jsonEnvio = "", string jsonResposta = "")
        {
            return _controleRepository.AtualizaControle(NOME_CONTROLE, Controle.Construir(filial, data, possuiErro, jsonEnvio, jsonResposta));
        }

        public DateTime? BuscarDataUltimaExportacao(int filial)
        {
            return _controleRepository.BuscarDataUlitimaExportacaoControle(NOME_CONTROLE, filial);
        }
    }
}
