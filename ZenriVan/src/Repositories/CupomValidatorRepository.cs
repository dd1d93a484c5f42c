/*
 * Answers two questions against the PDV database: whether a store's sale log table exists for a
 * given month, and whether a sale with a given store, date, register and coupon number is recorded
 * in it. The constructor opens one connection, every query reuses it, and Dispose releases it.
 */
using MySql.Data.MySqlClient;
using System;
using System.Data;
using EvneNex.DB;
using EvneNex.Services;
using ZenriVan.Models;
using ZenriVan.Interfaces;

namespace ZenriVan.Repositories
{
    class CupomValidatorRepository : ICupomValidatorRepository, IDisposable
    {
        private readonly IDbConnection _connection;

        public CupomValidatorRepository()
        {
            _connection = DBHelper.ConexaoBD(BancoConexao.PDV);
        }

        public void Dispose()
        {
            _connection.Dispose();
        }

        public bool MesContemVenda(int loja, DateTime mesAno)
            => DBHelper.TabelaExistente(NomesTabelaService.TabelaLogVenda(loja, mesAno), _connection);

        public bool VendaExiste(int loja, DateTime data, int caixa, int cupom)
        {
            string nomeTabela = NomesTabelaService.TabelaLogVenda(loja, data);
            var retorno = DBHelper.LerNome(nomeTabela, $"cupom = {cupom} and data = '{data:yyyy-MM-dd}' and caixa = {caixa}", "cupom", "C", "", "", _connection);
            // LerNome returns the cupom column as text. An empty or non-numeric result gives
            // false; otherwise the parsed number must equal the requested coupon.
            if (!Int32.TryParse(retorno, out int cupomRetorno))
                return false;
            return cupomRetorno == cupom;
        }
    }
}
