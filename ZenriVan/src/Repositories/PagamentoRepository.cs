using ZenriVan.Interfaces;
using ZenriVan.Models;
using ZenriVan.Services;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using EvneNex.DB;

namespace ZenriVan.Repositories
{
    /// <summary>
    /// Reads a sale's payments from the per-store and per-date payment log and from the TEF log.
    /// </summary>
    public class PagamentoRepository : IPagamentoRepository
    {
        private readonly NomesTabelaService _tabelaService = new NomesTabelaService();

        public PagamentoRepository()
        {
            
        }

        #region Métodos Privados
        
        /// <summary>
        /// Preenche os dados de um pagamento simples a partir do DataReader
        /// </summary>
        /// <param name="reader">Reader com os dados do pagamento</param>
        /// <returns>Objeto Pagamento preenchido</returns>
        private Pagamento PreencherSimples(IDataReader reader)
        {
            // A plain payment is always a single instalment. The direct (decimal) cast requires
            // amount to be a non-NULL decimal column.
            return new Pagamento()
            {
                TipoPagamento = (Enums.TipoPagamento)Convert.ToInt32(reader["tipo_pagamento"]),
                Valor = (decimal)reader["amount"],
                Parcelamentos = 1
            };
        }

        /// <summary>
        /// Preenche os dados de um pagamento TEF a partir do DataReader
        /// </summary>
        /// <param name="reader">Reader com os dados do pagamento</param>
        /// <returns>Objeto Pagamento preenchido</returns>
        private Pagamento PreencherTef(IDataReader reader)
        {
            Pagamento pagamento = new Pagamento();
            pagamento.TipoPagamento = (Enums.TipoPagamento)Convert.ToInt32(reader["tipo_pagamento"]);
            pagamento.Valor = (decimal)reader["amount"];
            
            pagamento.CodigoBandeira = reader["acquirer_id"].ToString();
            // Brand, authorizer and BIN are filled only when there is a real acquirer code.
            // Otherwise they stay at their defaults.
            if (pagamento.CodigoBandeira != "" && pagamento.CodigoBandeira != "0")
            {
                pagamento.NomeBandeira = reader["acquirer_name"].ToString();
                pagamento.CodigoAutorizador = reader["authorizer_id"].ToString();
                pagamento.NomeAutorizador = reader["authorizer_name"].ToString();
                pagamento.Bin = reader["bin"].ToString();
            }
            
            // The query already turns 0 instalments into 1, so this is at least 1.
            pagamento.Parcelamentos = Convert.ToInt32(reader["instalments"]);
            return pagamento;
        }
        
        /// <summary>
        /// Carrega a lista de pagamentos simples
        /// </summary>
        /// <param name="loja">Código da loja</param>
        /// <param name="cupom">Número do cupom</param>
        /// <param name="caixa">Número do caixa</param>
        /// <param name="data">Data do pagamento</param>
        /// <param name="apenasTef">Se true, carrega apenas pagamentos TEF</param>
        /// <returns>Lista de pagamentos simples</returns>
        private List<Pagamento> CarregarListaPagamentoSimples(int loja, string cupom, int caixa, DateTime data, bool apenasTef = false)
        {
            List<Pagamento> pagamentos = new List<Pagamento>();

            // The log table is per store and per date. If it does not exist, an empty list is
            // returned and no query runs.
            if (DBHelper.TabelaExistente(_tabelaService.TabelaLogFin(loja, data)))
            {
                using (IDbConnection cn = DBHelper.ConexaoBD(BancoConexao.Emporium))
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(QueryBuscaSimples(loja, cupom, caixa, data, apenasTef), cn))
                    {
                        while (reader.Read())
                        {
                            pagamentos.Add(PreencherSimples(reader));
                        }
                    }
                }
            }

            return pagamentos;
        }
        
        /// <summary>
        /// Carrega a lista de pagamentos TEF
        /// </summary>
        /// <param name="loja">Código da loja</param>
        /// <param name="cupom">Número do cupom</param>
        /// <param name="caixa">Número do caixa</param>
        /// <param name="data">Data do pagamento</param>
        /// <returns>Lista de pagamentos TEF</returns>
        private List<Pagamento> CarregarListaPagamentoTef(int loja, string cupom, int caixa, DateTime data)
        {
            List<Pagamento> pagamentos = new List<Pagamento>();

            using (IDbConnection cn = DBHelper.ConexaoBD(BancoConexao.Emporium))
            {
                // The TEF log table depends only on the date, so the query filters the store
                // through t.empresa.
                if (DBHelper.TabelaExistente(_tabelaService.TabelaLogTef(data), cn))
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(QueryBuscaTef(loja, cupom, caixa, data), cn))
                    {
                        while (reader.Read())
                        {
                            pagamentos.Add(PreencherTef(reader));
                        }
                    }
                }
            }

            return pagamentos;
        }

        /// <summary>
        /// Converte o número do cupom para uso na query
        /// </summary>
        /// <param name="cupom">Número do cupom</param>
        /// <returns>Número do cupom ou null quando não numérico</returns>
        private static string CupomSql(string cupom)
        {
            // The coupon is normalised to a number, so "000123" becomes 123. A non-numeric coupon
            // becomes SQL null, and "= null" matches no row, so the result is empty.
            return long.TryParse(cupom, out var numero) ? numero.ToString() : "null";
        }
        
        /// <summary>
        /// Gera a query para buscar pagamentos simples
        /// </summary>
        /// <param name="loja">Código da loja</param>
        /// <param name="cupom">Número do cupom</param>
        /// <param name="caixa">Número do caixa</param>
        /// <param name="data">Data do pagamento</param>
        /// <param name="apenasTef">Se true, busca apenas pagamentos TEF</param>
        /// <returns>Query SQL</returns>
        private string QueryBuscaSimples(int loja, string cupom, int caixa, DateTime data, bool apenasTef)
        {
            // Maps codmpsatnfce 1, 2, 3, 4, 11 and 19 to types 0, 1, 2, 3, 4 and 7, and any other
            // code to 999. The join casts both codes to unsigned so "05" equals "5". Rows of
            // empresa 999 match only when the store has no row of its own.
            string query = 
                "SELECT lf.caixa, lf.cupom, lf.valorliq, " +
                "case when f.codmpsatnfce = 1 then 0 when f.codmpsatnfce = 2 then 1 when f.codmpsatnfce = 3 then 2 when f.codmpsatnfce = 4 then 3 when f.codmpsatnfce = 11 then 4 when f.codmpsatnfce = 19 then 7 else 999 end as tipo_pagamento, " +
                "lf.valorliq AS amount " +
                $"FROM {_tabelaService.TabelaLogFin(loja, data)} lf " +
                $"left join finalizadoras f on cast(f.codigo AS unsigned) = cast(lf.codigo AS unsigned) and (f.empresa = {loja} OR (f.empresa = 999 AND NOT EXISTS (SELECT 1 FROM finalizadoras f2 WHERE f2.empresa = {loja} AND cast(f2.codigo AS unsigned) = cast(lf.codigo AS unsigned)))) ";
            
            // TEF = NULL ou VAZIO
            if (!apenasTef)
            {
                // t_tef splits the log in two: rows without it are plain payments, and rows with
                // it are TEF payments.
                query += "WHERE (t_tef IS NULL OR t_tef = '') ";
            }
            // TEF <> NULL ou VAZIO
            else
            {
                query += "WHERE (t_tef IS NOT NULL and t_tef <> '') ";
            }

            // Outros termos
            query += $"and cupom = {CupomSql(cupom)} and lf.caixa = {caixa} and lf.data = '{data:yyyy-MM-dd}'";

            return query;
        }
        
        /// <summary>
        /// Gera a query para buscar pagamentos TEF
        /// </summary>
        /// <param name="loja">Código da loja</param>
        /// <param name="cupom">Número do cupom</param>
        /// <param name="caixa">Número do caixa</param>
        /// <param name="data">Data do pagamento</param>
        /// <returns>Query SQL</returns>
        private string QueryBuscaTef(int loja, string cupom, int caixa, DateTime data)
        {
            // Mode is padded to four digits and its first two are the type. For example, 201
            // becomes "0201", giving prefix "02" and type 2. 9999 has prefix "99", so it falls
            // through to the instituicao check.
            string query =
                "SELECT SUBSTRING( LPAD(t.mode, 4, '0'),1,2) AS 'mode', " +
                "case when SUBSTRING( LPAD(t.mode, 4, '0'),1,2) = '02' then 2 " + // Crédito
                "when SUBSTRING( LPAD(t.mode, 4, '0'),1,2)  = '01' then 3 " + // Débito
                "when SUBSTRING( LPAD(t.mode, 4, '0'),1,2)  = '03' then 4 " + // Vale Alimentação / Refeição
                "when t.mode = 9999 and instituicao = 'PIX' then 5 " + // Pix
                "when t.mode = 9999 and instituicao <> 'PIX' then 6 " + // Meio de Pagamento (Exemplo: fidelizações)
                "ELSE 999 END AS tipo_pagamento, t.autorizadora AS authorizer_id, " +
                "a.tab_desc AS authorizer_name,  t.bandeira AS acquirer_id, " +
                "b.tab_desc AS acquirer_name, t.valor AS amount, " +
                "IF(t.parcelas = 0, 1, t.parcelas) AS instalments, " +
                "t.bin as bin " +
                $"FROM {_tabelaService.TabelaLogTef(data)} t " +
                "LEFT JOIN st_autorizadora_sitef a ON t.autorizadora = a.tab_cod " +
                "LEFT JOIN st_bandeira_sitef b ON t.bandeira = b.tab_cod " +
                $"WHERE t.status = 0 and t.empresa = {loja} and t.cupom = {CupomSql(cupom)} and t.caixa = {caixa}";
            // Only status 0 rows are read, and the date only picks the table.
            return query;
        }

        #endregion

        /// <summary>
        /// Carrega todos os pagamentos de um cupom
        /// </summary>
        /// <param name="loja">Código da loja</param>
        /// <param name="cupom">Número do cupom</param>
        /// <param name="caixa">Número do caixa</param>
        /// <param name="data">Data do pagamento</param>
        public List<Pagamento> CarregarLista(int loja, string cupom, int caixa, DateTime data)
        {
            // Plain payments come only from log rows without t_tef, so they never overlap either
            // TEF source.
            List<Pagamento> pagamentos = CarregarListaPagamentoSimples(loja, cupom, caixa, data);
            List<Pagamento> pagamentosTef = CarregarListaPagamentoTef(loja, cupom, caixa, data);
            
            // Caso não exista registro TEF, carrega os pagamentos simples marcados como TEF
            if (!pagamentosTef.Any())
            {
                // TEF log rows take precedence. The payment log's TEF-marked rows are used only
                // when the TEF log has none, so no TEF payment is counted twice.
                pagamentosTef = CarregarListaPagamentoSimples(loja, cupom, caixa, data, true);
            }
            // Ajustando lista com os dois tipos
           
            return pagamentos.Concat(pagamentosTef).ToList();
        }




    }
}
