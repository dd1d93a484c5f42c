/*
 * Gathers one company's monthly sales log tables into a newly created scratch table, then either
 * totals it per product into a caller-named table or returns the scratch table's name. Monthly
 * table names are log, the three-digit company, venda, the month and the two-digit year; the
 * summary variant adds a res suffix. Months whose table does not exist are skipped. Two further
 * helpers check whether a receipt was cancelled and sum the discounts of cancelled receipts,
 * escaping text values through EscaparValor.
 */
using System;
using System.Reflection;
using System.Data;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;

namespace MideZo.Model
{
    using EvneNex.DB;
    using static EvneNex.Repositorio;

    public class Venda
    {
        /// <summary>
        /// This is the target table for TodasTotalizadasPorProduto. The parameterless constructor
        /// leaves it null, so only the other constructor prepares an instance for that method.
        /// </summary>
        private readonly string _nomeTabela;

        public Venda(string nomeTabela)
        {
            _nomeTabela = nomeTabela;
        }

        public Venda()
        {

        }

        /// <summary>
        /// First fills a scratch table with the period's rows, then inserts one aggregated row per
        /// product and company into _nomeTabela. The insert has no column list, so the target table
        /// must have exactly these 19 columns in this order, with zeros filling the positions not
        /// computed here. Product attributes come from tabelaEs1, joined on code and company, and
        /// from tabelaEs1P, joined on code only. Errors are logged and rethrown.
        /// </summary>
        public bool TodasTotalizadasPorProduto(long codigoEmpresa, DateTime dataInicial, DateTime dataFinal, string tabelaEs1, string tabelaEs1P)
        {
            try
            {
                var sqlJuntar = JuntarTodasDoPeriodo(dataInicial, dataFinal, codigoEmpresa);

                var sql = $"insert into {_nomeTabela} ";
                sql += "select  me.es1_cod, es1p_rel.es1_familia, es1p_rel.es1_departamento, 0, sum(me.quant) as quant ";
                sql += ",sum(me.valorliq) as total, 0, 0, es1p_rel.es1_secao, 0, sum(me.es1_prcusto) as prcusto ";
                sql += ",sum(me.es1_prcompra) as prcompra, es1_rel.cg2_cod, sum(me.es1_pmz) as pmz, 0 as codcli , 0 ";
                sql += ",es1p_rel.es1_tipo, 0, es1_rel.es1_empresa ";
                sql += $"from {sqlJuntar} me ";
                sql += $"inner join {tabelaEs1} es1_rel on me.es1_cod = es1_rel.es1_cod and me.empresa = es1_rel.es1_empresa ";
                sql += $"inner join {tabelaEs1P} es1p_rel on me.es1_cod = es1p_rel.es1_cod ";
                // The date range is applied again here, on top of the same filter already used
                // when filling the scratch table.
                sql += $"where   me.data between '{dataInicial.FormataData()}' and '{dataFinal.FormataData()}' ";
                sql += $"and es1_rel.es1_empresa = {codigoEmpresa} ";
                sql += "group by me.es1_cod, es1_rel.es1_empresa";
                DBHelper.ExecutaInstrucaoSQL(sql);
                return true;
            }
            catch (Exception ex)
            {
                ex.TrataErroLog(MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Uses the default product tables es1 and es1p.
        /// </summary>
        public bool TodasTotalizadasPorProduto(long codigoEmpresa, DateTime dataInicial, DateTime dataFinal)
        {
            return TodasTotalizadasPorProduto(codigoEmpresa, dataInicial, dataFinal, "es1", "es1p");
        }

        /// <summary>
        /// Walks month by month, comparing yyMM keys built from the two-digit year and month. A
        /// start in month 11 of year 23 and an end in month 2 of year 24 give keys 2311, 2312, 2401
        /// and 2402, so four tables are checked; for company 7 and key 2402 the name is
        /// log007venda0224res. AddMonths may clamp the day, for example 31 to 30, but only year and
        /// month feed the key, so each month is still visited once. If no monthly table exists, the
        /// scratch table is returned empty.
        /// </summary>
        private static string JuntarTodasDoPeriodo(DateTime dataInicial, DateTime dataFinal, long codigoEmpresa)
        {
            var tabelaRetorno = CriarTabelaTemporariaLogVenda();

            try
            {
                var data = dataInicial;
                while (int.Parse(data.Year.ToString().Substring(2) + data.Month.ToString("D2")) <= int.Parse(dataFinal.Year.ToString().Substring(2) + dataFinal.Month.ToString("D2")))
                {
                    var tabela = $"log{codigoEmpresa:D3}venda{data.Month:D2}{data.Year.ToString().Substring(2)}res";
                    if (BaseModel.TabelaExiste(tabela))
                    {
                        var sqlJuntar = $"insert into {tabelaRetorno} ";
                        // The company code is appended as a literal to fill the scratch table's
                        // last column, empresa.
                        sqlJuntar += "select data, es1_cod, es1_desc, es1_codbarra, valorliq, quant, es1_prcompra, es1_prcusto, es1_pmz, margem, es1_familia, es1_departamento, es1_secao, tributo, es1_piscofins, " + codigoEmpresa + " ";
                        sqlJuntar += $"from {tabela} ";
                        // Every monthly table is filtered by the whole requested range, which
                        // trims the first and last months to the requested days; rows with zero or
                        // negative quantity are dropped.
                        sqlJuntar += $"where data between '{dataInicial.FormataData()}' and '{dataFinal.FormataData()}' and quant > 0 ";

                        DBHelper.ExecutaInstrucaoSQL(sqlJuntar);
                    }

                    data = data.AddMonths(1);
                }
            }
            catch (Exception ex)
            {
                ex.TrataErroLog(MethodBase.GetCurrentMethod());
                throw;
            }

            return tabelaRetorno;
        }

        /// <summary>
        /// Uses the same month walk as JuntarTodasDoPeriodo, but over the detailed tables without
        /// the res suffix and with an explicit column list. The date range only chooses which
        /// tables are read. Rows are filtered just by quant &gt; 0 and the optional filtro, which
        /// is appended as SQL text and can refer to the alias me. Unlike the other helpers, a
        /// failure is logged and the method returns an empty string instead of throwing, so callers
        /// must check for that.
        /// </summary>
        public static string JuntarTodasDoPeriodoCompleto(DateTime dataInicial, DateTime dataFinal, long codigoEmpresa, string filtro = "")
        {
            var tabelaRetorno = "";

            try
            {
                tabelaRetorno = CriarTabelaTemporariaLogVendaCompleta();

                var data = dataInicial;
                while (int.Parse(data.Year.ToString().Substring(2) + data.Month.ToString("D2")) <= int.Parse(dataFinal.Year.ToString().Substring(2) + dataFinal.Month.ToString("D2")))
                {
                    var tabela = $"log{codigoEmpresa:D3}venda{data.Month:D2}{data.Year.ToString().Substring(2)}";
                    if (DBHelper.TabelaExistente(tabela, null))
                    {
                        var sqlJuntar = $"insert into {tabelaRetorno} ";
                        sqlJuntar += "(tipo, cupom, data, caixa, loja, item, codbusca, quant, prunit, tributo, desconto, tpdesc, total, totdesc, codprod, familia, departamento, es1_prcompra";
                        sqlJuntar += ", es1_prcusto, codcli, margem, CMV, vendedor, comanda, operador, hora, promo, comissao, acrescimo, es1_piscofins, reproccanc, mfd, criptografia, codcomposto";
                        sqlJuntar += ", es1_cstpis, pis_natreceita, consumidor, operador_atualizado, tipo_promo, promo_retroativo, datahoravendaitem, datahoracancelamentoitem, motivodesconto";
                        sqlJuntar += ", estoque_estornado, estoque_baixado)";
                        // loja is replaced by the company code in every copied row.
                        sqlJuntar += $"( select tipo, cupom, data, caixa, {codigoEmpresa} as loja, item, codbusca, quant, prunit, tributo, desconto, tpdesc, total, totdesc, codprod, familia, departamento, es1_prcompra";
                        sqlJuntar += ", es1_prcusto, codcli, margem, CMV, vendedor, comanda, operador, hora, promo, comissao, acrescimo, es1_piscofins, reproccanc, mfd, criptografia, codcomposto";
                        sqlJuntar += ", es1_cstpis, pis_natreceita, consumidor, operador_atualizado, tipo_promo, promo_retroativo, datahoravendaitem, datahoracancelamentoitem, motivodesconto";
                        sqlJuntar += ", estoque_estornado, estoque_baixado ";
                        sqlJuntar += $" from {tabela} me ";
                        sqlJuntar += $" where me.quant > 0 ";
                        if (!string.IsNullOrEmpty(filtro))
                        {
                            sqlJuntar += $" and {filtro} ";
                        }
                        sqlJuntar += ")";

                        DBHelper.ExecutaInstrucaoSQL(sqlJuntar);
                    }

                    data = data.AddMonths(1);
                }
            }
            catch (Exception ex)
            {
                ex.TrataErroLog(MethodBase.GetCurrentMethod());
                tabelaRetorno = "";
            }

            return tabelaRetorno;
        }

        /// <summary>
        /// Creates a table under a name from RetornaNomeTabelaTemporaria, with the 16 columns
        /// JuntarTodasDoPeriodo inserts by position. It adds an index over the columns
        /// TodasTotalizadasPorProduto filters, groups and sums, and the storage engine comes from
        /// Ini.Engine.
        /// </summary>
        private static string CriarTabelaTemporariaLogVenda()
        {
            try
            {
                var nomeTabela = DBHelper.RetornaNomeTabelaTemporaria();
                var sql = "create table " + nomeTabela + " " +
                          "(data date," +
                          "es1_cod int(6) not null default 0, " +
                          "es1_desc varchar(60), " +
                          "es1_codbarra varchar(14), " +
                          "valorliq decimal(16,3) not null default 0, " +
                          "quant decimal(16,5) not null default 0, " +
                          "es1_prcompra decimal(16,5) default 0, " +
                          "es1_prcusto decimal(16,5) default 0, " +
                          "es1_pmz decimal(16,5) default 0, " +
                          "margem decimal(16,5) default 0, " +
                          "es1_familia int(6) not null default 0," +
                          "es1_departamento int(6) not null default 0, " +
                          "es1_secao int(6) not null default 0, " +
                          "tributo char(3)  not null default '' " +
                          ", es1_piscofins smallint(2) not null default 1 " +
                          ", empresa smallint(3) not null default 1, " +
                          "INDEX idx_cover_2 (es1_cod, data, quant, valorliq, es1_prcusto, es1_prcompra, es1_pmz)) " +
                          $"ENGINE = {Ini.Engine}";
                DBHelper.ExecutaInstrucaoSQL(sql);
                return nomeTabela;
            }
            catch (Exception ex)
            {
                ex.TrataErroLog(MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Defines the columns that JuntarTodasDoPeriodoCompleto names in its insert list, plus
        /// three secondary keys. The primary key is cupom, data, caixa and item, so a row repeating
        /// that key across monthly tables makes the insert fail and the caller return an empty
        /// string.
        /// </summary>
        private static string CriarTabelaTemporariaLogVendaCompleta()
        {
            try
            {
                var nomeTabela = DBHelper.RetornaNomeTabelaTemporaria();
                var sql = "create table  " + nomeTabela + " (" +
                          "tipo  char(1) not null default '', cupom  char(6) not null default '', data date not null default '0000-00-00', caixa  char(3) not null default ''," +
                          "loja  char(4) not null default '', item  char(6) not null default '', codbusca  char(14) not null default '', quant  decimal(16, 5) not null," +
                          "prunit  decimal(16, 2) not null default '0.00', tributo  char(3) not null default '', desconto  decimal(16, 5) not null default '0.00000'," +
                          "tpdesc  char(1) not null default '', total  decimal(16, 5) not null default '0.00000', totdesc  decimal(16, 2) not null default '0.00'," +
                          "codprod  int(10) not null default '0', familia  int(6) not null default '0', departamento  int(6) not null default '0', es1_prcompra  decimal(16, 5) default '0.00000'," +
                          "es1_prcusto  decimal(16, 5) default '0.00000', codcli  int(10) not null default '0', margem  decimal(16, 5) not null default '0.00000', cmv  decimal(16, 5) not null default '0.00000'," +
                          "vendedor smallint(1) not null default '0', comanda  int(6) not null default '0', operador bigint(6) not null default '0', hora time default null," +
                          "promo  int(10) not null default '0', comissao  decimal(16, 3) not null default '0.000', acrescimo  decimal(16, 3) not null default '0.000'," +
                          "es1_piscofins smallint(2) not null default '1', reproccanc smallint(1) not null default '0', mfd smallint(1) not null default '0', criptografia longtext," +
                          "codcomposto  int(6) not null default '0', es1_cstpis varchar(3) not null default '', pis_natreceita varchar(3) not null default ''," +
                          "consumidor  char(14) not null default '', operador_atualizado tinyint(1) default null, tipo_promo  int(2) not null default '0', promo_retroativo  int(3) not null default '0'," +
                          "datahoravendaitem datetime default null, datahoracancelamentoitem datetime default null, motivodesconto  int(6) not null default '0'," +
                          "estoque_estornado smallint(1) not null default '0', estoque_baixado smallint(1) not null default '0', primary key(cupom , data , caixa , item )," +
                          "key idx_optmz_cover_1(data , caixa , cupom , consumidor ), key idx_optmz_cover_2(cupom , caixa , data , codcli , hora ), key idx_optmz_cover_3(data , caixa , cupom )" +
                          ") " +
                          $"engine = {Ini.Engine}";
                DBHelper.ExecutaInstrucaoSQL(sql);
                return nomeTabela;
            }
            catch (Exception ex)
            {
                ex.TrataErroLog(MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Returns false without querying when the finalization table is missing. Otherwise it
        /// looks for a row with tipo 2 for the same receipt, till and day; cupom and caixa are
        /// escaped, and the date is formatted by FormataData.
        /// </summary>
        public static bool Cancelada(MideZo.Model.Scanntech.ScanntechVendaLog logScann, string cupom, string caixa, DateTime data)
        {
            var retorno = false;

            if (!DBHelper.TabelaExistente(logScann.TabelaFinalizacao, null))
            {
                return retorno;
            }

            try
            {
                var sql = $"select tipo from {logScann.TabelaFinalizacao}\r\n                where tipo = 2 and cupom = '{EscaparValor(cupom)}' and caixa = '{EscaparValor(caixa)}' \r\n                and data = '{data.FormataData()}'";

                using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                using (var reader = DBHelper.RecuperaReader(sql, conexao))
                {
                    retorno = reader.HasRow();
                }
            }
            catch (Exception ex)
            {
                ex.TrataErroLog(MethodBase.GetCurrentMethod());
                throw;
            }

            return retorno;
        }
        /// <summary>
        /// Sums desconto of sales rows joined to control rows that have cancelamento 1,
        /// venda_transmitida 1 and fechamento_diario_transmitido 0, for one store and till. An
        /// aggregate without GROUP BY always returns one row, and coalesce turns an empty match
        /// into 0, so the result is 0 rather than null when nothing matches.
        /// </summary>
        public static decimal TotalDescontoCancelados(string tabelaVenda, string tabelaScanntech, string loja, string caixa)
        {
            var retorno = 0.0m;

            try
            {
                var sql = $@"select coalesce(sum(desconto),0) as desconto from {tabelaVenda} l 
                     inner join {tabelaScanntech} s on s.cupom = l.cupom and s.data = l.data and s.caixa = l.caixa and s.loja = '{EscaparValor(loja)}' 
                     where s.cancelamento = 1 and s.venda_transmitida = 1  and s.fechamento_diario_transmitido = 0 and s.caixa = '{EscaparValor(caixa)}'";

                using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                using (var reader = DBHelper.RecuperaReader(sql, conexao))
                {
                    if (reader.Read())
                    {
                        retorno = reader.GetDecimal(reader.GetOrdinal("desconto"));
                    }
                }
            }
            catch (Exception ex)
            {
                ex.TrataErroLog(MethodBase.GetCurrentMethod());
                throw;
            }

            return retorno;
        }

        /// <summary>
        /// Doubles backslashes and single quotes so a value can sit inside a quoted literal: a\b'c
        /// becomes a\\b''c. A null input stays null, and interpolating null yields empty text.
        /// </summary>
        private static string EscaparValor(string valor)
        {
            return valor?.Replace("\\", "\\\\").Replace("'", "''");
        }
    }
}
