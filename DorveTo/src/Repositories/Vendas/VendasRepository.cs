/*
 * Writes discount records into tables split by store and month, and creates each table the first
 * time it is used. Both public methods open a connection from the injected database manager and
 * pass each record to InserirDescontoInternal. That method works out the table name, makes sure
 * the table exists, then runs an INSERT whose values are all parameters. The instance keeps a list
 * of the table names it has already created, so it sends the CREATE statement once per name for
 * its lifetime.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using DorveTo.DTO.Vendas;
using DorveTo.Interfaces.Vendas;
using EvneNex.Data;
using EvneNex.DB;
using EvneNex.Model;
using static EvneNex.DB.DatabaseExtensions;

namespace DorveTo.Repositories.Vendas
{
    public class VendasRepository : IVendasRepository
    {
        private readonly IDatabaseManager _dbHelper;
        /// <summary>
        /// Holds the table names this instance has already created. The list is per instance, so a
        /// new repository sends CREATE TABLE IF NOT EXISTS again, and the database accepts that for
        /// an existing table.
        /// </summary>
        private List<string> _tabelasDescontosCriadas = new List<string>();

        public VendasRepository(IDatabaseManager dbHelper)
        {
            _dbHelper = dbHelper;
        }

        public void InserirDesconto(DescontoDto desconto)
        {
            // The connection is disposed as soon as the single insert returns or throws.
            using (IDbConnection connection = _dbHelper.ConexaoBD(EvneNex.DB.BancoConexao.Base))
            {
                InserirDescontoInternal(desconto, connection);
            }
        }

        public void InserirDescontos(List<DescontoDto> descontos)
        {
            // One connection serves the whole list. No transaction is opened here, so if one
            // record throws, the loop stops and the rows already inserted remain. An empty list
            // opens and closes the connection without writing anything.
            using (IDbConnection connection = _dbHelper.ConexaoBD(EvneNex.DB.BancoConexao.Base))
            {

                foreach (var desconto in descontos)
                {
                    InserirDescontoInternal(desconto, connection);
                }
            }
        }

        private void InserirDescontoInternal(DescontoDto desconto, IDbConnection connection)
        {
            // The store number is padded to at least three digits and the month and two-digit year
            // come from the record's Data. For example, Loja 7 with month 3 of a year ending in 24
            // gives "log007descontos0324". A store above 999 keeps all its digits.
            string tableName = string.Format("log{0}descontos{1:MMyy}", desconto.Loja.ToString("000"), desconto.Data);
            // This must run before the insert so that the table for this store and month exists.
            // The table name is concatenated into the SQL, and only the column values are
            // parameters.
            CriarTabelaDescontos(connection, tableName);

            using (IDbCommand command = connection.CreateCommand())
            {
                // The column list and the @names must match one for one. The parameters below are
                // added by name, so their order differs from the column order.
                string sql = "\r\n                    INSERT INTO " + tableName + " (data, loja, rv, nitem, id_desconto_pdv, codprod, valor, tipodesc, tipopm, codpromo, qtditem, caixa, serie, opr, codbarra, vlrdescaplicado, code_desconto_integracao, qtdItemDesc, codMotivoDesc) \r\n                    VALUES                   (@data, @loja, @rv, @nitem, @id_desconto_pdv, @codprod, @valor, @tipodesc, @tipopm, @codpromo, @qtditem, @caixa, @serie, @opr, @codbarra, @vlrdescaplicado, @code_desconto_integracao, @qtdItemDesc, @codMotivoDesc);";

                command.CommandText = sql;
                command.AddParameterWithValue("@loja", desconto.Loja);
                command.AddParameterWithValue("@rv", desconto.Rv);
                command.AddParameterWithValue("@nitem", desconto.NItem);
                command.AddParameterWithValue("@id_desconto_pdv", desconto.IdDescontoPdv);
                command.AddParameterWithValue("@codprod", desconto.CodProd);
                command.AddParameterWithValue("@valor", desconto.ValorDesconto);
                command.AddParameterWithValue("@tipodesc", desconto.TipoDesconto);
                command.AddParameterWithValue("@tipopm", desconto.TipoPm);
                command.AddParameterWithValue("@codpromo", desconto.CodPromo);
                command.AddParameterWithValue("@qtditem", desconto.QtdItem);
                command.AddParameterWithValue("@data", desconto.Data);
                command.AddParameterWithValue("@caixa", desconto.Caixa);
                command.AddParameterWithValue("@serie", desconto.Serie);
                command.AddParameterWithValue("@opr", desconto.Opr);
                command.AddParameterWithValue("@codbarra", desconto.CodigoBarras);
                command.AddParameterWithValue("@vlrdescaplicado", desconto.VlrDescAplicado);
                command.AddParameterWithValue("@code_desconto_integracao", desconto.CodeDescontoIntegracao);
                command.AddParameterWithValue("@qtdItemDesc", desconto.QtdItemDesc);
                command.AddParameterWithValue("@codMotivoDesc", desconto.CodMotivoDesc);

                // The unique index on loja, rv, id_desconto_pdv, data and caixa makes the database
                // reject a second insert of the same discount. That duplicate-key error reaches
                // the caller.
                command.ExecuteNonQuery();
            }
        }

        private void CriarTabelaDescontos(IDbConnection connection, string nomeTabela)
        {
            if (_tabelasDescontosCriadas.Contains(nomeTabela))
            {
                return; // Já foi criada
            }

            // The unique key on (loja, rv, id_desconto_pdv, data, caixa) identifies a discount
            // within the table, and id is only a surrogate key.
            string sql = @"
               CREATE TABLE IF NOT EXISTS " + nomeTabela + @" (
                   id INT(11) NOT NULL AUTO_INCREMENT,
                   loja SMALLINT(3) NOT NULL DEFAULT 0,
                   caixa VARCHAR(3) NOT NULL DEFAULT '',
                   data DATE DEFAULT NULL,
                   rv INT(9) NOT NULL DEFAULT 0,
                   nitem INT(6) NOT NULL DEFAULT 0,
                   id_desconto_pdv INT(6) NOT NULL DEFAULT 0,
                   codprod INT(10) NOT NULL DEFAULT 0,
                   valor DECIMAL(16,3) NOT NULL DEFAULT 0,
                   tipodesc INT(3) NOT NULL DEFAULT 0,
                   tipopm INT(3) NOT NULL DEFAULT 0,
                   codpromo INT(6) NOT NULL DEFAULT 0,
                   qtditem DECIMAL(16,3) NOT NULL DEFAULT 0,
                   serie VARCHAR(3) NOT NULL DEFAULT '',
                   opr INT(10) NOT NULL DEFAULT 0,
                   codbarra VARCHAR(14) NOT NULL DEFAULT '',
                   vlrdescaplicado DECIMAL(16,3) NOT NULL DEFAULT 0,
                   code_desconto_integracao VARCHAR(50) NOT NULL DEFAULT '',
                   qtdItemDesc DECIMAL(16,3) NOT NULL DEFAULT 0,
                   codMotivoDesc INT(3) NOT NULL DEFAULT 0,
                   PRIMARY KEY (`id`),
	               UNIQUE INDEX `loja` (`loja`, `rv`, `id_desconto_pdv`,`data`,`caixa`)
               );";

            using (IDbCommand command = connection.CreateCommand())
            {
                command.CommandText = sql;
                command.ExecuteNonQuery();
                // The name is recorded only after ExecuteNonQuery returns, so a failed CREATE is
                // tried again on the next insert for that table.
                _tabelasDescontosCriadas.Add(nomeTabela);
            }
        }
    }
}
