/*
 * Reads and writes discounts for completed sales in descontos_crescevendas. Writes use REPLACE
 * INTO on the unique (id, loja, code) index, so resending a code for the same transaction and
 * store overwrites it; reads join the store's transaction log, named by TransacoesRepository, by
 * receipt and register.
 */
using EvneNex.DB;
using MySql.Data.MySqlClient;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Reflection;
using ZenriVan.Enums;
using ZenriVan.Enums.CresceVendas;
using ZenriVan.Interfaces.CresceVendas;
using ZenriVan.Models.CresceVendas.V2;

namespace ZenriVan.Repositories.CresceVendas
{
    public class ConclusaoVendaRepository : IConclusaoVendaRepository
    {
        private readonly TransacoesRepository _transacoesRepository;
        /// <summary>
        /// Static, so the flag is shared by every instance of this repository.
        /// </summary>
        private static bool _tabelaDescontosCriada = false;

        public ConclusaoVendaRepository()
        {
            _transacoesRepository = new TransacoesRepository(TipoIntegracao.CRESCEVENDAS, "");
        }

        /// <summary>
        /// Returns null when the table does not exist or the query finds no rows, and a list
        /// otherwise; any exception is logged and the rows read so far are returned.
        /// </summary>
        public List<DescontoDto> BuscarDescontos(int filial, DateTime data, string cupom, int caixa)
        {
            var descontos = new List<DescontoDto>();
            try
            {
                using (var con = DBHelper.ConexaoBD())
                {
                    if (!DBHelper.TabelaExistente("descontos_crescevendas"))
                        return null;

                    // cupom must parse as a whole number; text such as "12A" throws
                    // FormatException, which the catch below logs.
                    var comando = @"select d.* from descontos_crescevendas d inner join "
                                  + $@"{_transacoesRepository.TabelaLogTransacao(filial, data)} l ON d.id = l.id and d.loja = l.loja "
                                  + $@"where l.rv = {long.Parse(cupom, NumberStyles.Integer, CultureInfo.InvariantCulture)} and l.caixa = {caixa} and l.loja = {filial}";

                    using (var c = DBHelper.RecuperaReader(comando, con))
                    {
                        if (!DBHelper.HasRow(c))
                            return null;

                        while (c.Read())
                        {
                            var desconto = new DescontoDto();

                            desconto.Codigo = c["code"].ToString();
                            desconto.Quantity = (decimal)c["quantity"];
                            desconto.Valor = (decimal)c["value"];

                            descontos.Add(desconto);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
            }

            return descontos;
        }

        public bool ProcessarDescontos(List<DescontoDRO> descontos, string id, int loja)
        {
            CriarTabelaDescontos();

            // A null list writes nothing and the method still returns true.
            descontos?.ForEach(d =>
            {
                // Quantity gets three decimals and Valor two, with commas turned into dots so the
                // SQL literal parses under any culture: a quantity of 1.5 under a comma-decimal
                // culture formats as "1,500" and is sent as 1.500.
                var comando = "REPLACE INTO `descontos_crescevendas` (`id`, `loja`, `code`, `quantity`, `value`) " +
                              $"VALUES ('{Escapar(id)}', '{loja}', '{Escapar(d.Codigo)}', {d.Quantity.ToString("0.000").Replace(",", ".")}, {d.Valor.ToString("0.00").Replace(",", ".")});";

                DBHelper.ExecutaInstrucaoSQL(comando);
            });

            return true;
        }

        private static string Escapar(string valor)
        {
            // Escapes for a MySQL string literal; a null value comes out as an empty string once
            // interpolated.
            return valor == null ? null : MySqlHelper.EscapeString(valor);
        }

        private void CriarTabelaDescontos()
        {
            // Returns early once the static flag is set; otherwise CREATE TABLE IF NOT EXISTS
            // leaves an existing table unchanged.
            if (_tabelaDescontosCriada)
                return;

            DBHelper.ExecutaInstrucaoSQL(
                "CREATE TABLE IF NOT EXISTS `descontos_crescevendas` (" +
                "`id` VARCHAR(36) NOT NULL," +
                "`loja` INT(11) NOT NULL," +
                "`code` VARCHAR(14) NOT NULL DEFAULT '', " +
                "quantity DECIMAL(9,3) NOT NULL DEFAULT '0.000'," +
                "value DECIMAL(9,2) NOT NULL DEFAULT '0.00'," +
                "UNIQUE INDEX `unique` (`id`, `loja`, `code`)," +
                "INDEX `id` (`id`)," +
                "INDEX `loja` (`loja`));");
        }
    }
}
