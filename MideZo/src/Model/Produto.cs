/*
 * Maps product rows to Produto objects and updates stock and ABC class columns. It works over the
 * es1 table, joined with es1p, es1a, es1h and the scanntech tables. Most lookups build SQL text,
 * open a connection from DBHelper.ConexaoBD, read it through EvneNex.DB.DBHelper.RecuperaReader
 * and map each row to a Produto; on an exception they log it with TrataErroLog and rethrow it.
 * Ativos reads the table named in NomeTabela in blocks of at most 100 rows and writes the last
 * code read back into its ref argument. Gravar rebuilds the inherited campos list from the current
 * properties before passing the object to Salvar.
 */
using MideZo.Model.Scanntech;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;

namespace MideZo.Model
{
    /// <summary>
    /// Static members always query es1 and its related tables directly. Instance members use
    /// NomeTabela, so the same paging and count queries can run against another table that has the
    /// same es1_* columns.
    /// </summary>
    public class Produto : BaseModel
    {
        public long Codigo { get; set; }
        public string CodigoBarraPadrao { get; set; }
        public int Empresa { get; set; }
        public decimal PrecoVenda { get; set; }
        public string Descricao { get; set; }
        public decimal EstoqueAtual { get; set; }
        public decimal EstoqueMaximo { get; set; }
        public decimal EstoqueMinimo { get; set; }
        public decimal PrecoCompra { get; set; }
        public decimal QuantidadeEmbalagemCompra { get; set; }
        public decimal QuantidadeEmbalagemVenda { get; set; }
        public string UnidadeMedidaCompra { get; set; }
        public string UnidadeMedidaVenda { get; set; }
        /// <summary>
        /// DataAlteracaoPreco and DataPrecoAlterado come from nullable date columns and keep
        /// DateTime's default value when the column is null. The two Hora* properties are parsed
        /// from text columns.
        /// </summary>
        public DateTime DataAlteracaoPreco { get; set; }
        public DateTime HoraAlteracaoPreco { get; set; }
        public DateTime DataPrecoAlterado { get; set; }
        public DateTime HoraPrecoAlterado { get; set; }
        /// <summary>
        /// Stays 0 for products built by lookups that do not select es1_ultpreco. In Gravar it is
        /// still written to es1_ultpreco.
        /// </summary>
        public decimal UltimoPrecoVenda { get; set; } = 0;
        public bool Marcado { get; set; } = false;
        public bool Impresso { get; set; } = false;
        public bool RegistraComposicaoPdv { get; set; }
        public bool FormaPrecoPeloProdutoComposto { get; set; }
        public decimal PrecoCusto { get; set; }
        public decimal PrecoCustoMedio { get; set; }
        public decimal MargemLucroAplicada { get; set; }
        public decimal MargemComercializacao { get; set; }
        public decimal PrecoSugestao { get; set; }
        public decimal PrecoSugestaoMedia { get; set; }

        /// <summary>
        /// Read from es1_giro only by the ABC listing. Gravar writes it back to es1_giro.
        /// </summary>
        public decimal GiroDiario { get; set; }
        /// <summary>
        /// Filled only by PendentesSincronizacaoScanntech. It is null on products built any other
        /// way.
        /// </summary>
        public List<ScanntechProdutoLog> ScanntechProdutoLogs { get; set; }

        /// <summary>
        /// The ABC listing fills this from the first character of es1_classeabc. Because A is the
        /// enum's first member, a product whose class was never set reads as Classe.A.
        /// </summary>
        public Classe ClasseAbc { get; set; }

        /// <summary>
        /// The letters match the first character of the es1_classeabc column, which
        /// AtualizarCurvaAbc writes as a class followed by a subclass.
        /// </summary>
        public enum Classe
        {
            A,
            B,
            C
        }

        /// <summary>
        /// Selects which private listing Ativos runs. Each listing reads a different set of columns
        /// for its own calculation.
        /// </summary>
        public enum TipoLista
        {
            ProcessamentoEstoque,
            CalculoMargemAplicada,
            CalculoPrecoSugestao,
            CalculoEstoqueClassificacaoAbc
        }

        /// <summary>
        /// Defaults to the es1 table so that the instance queries and Salvar target it.
        /// </summary>
        public Produto()
        {
            this.NomeTabela = "es1";
        }

        /// <summary>
        /// Sets only the code. The other fields stay at their defaults until a lookup fills them.
        /// </summary>
        public Produto(long codigo)
        {
            this.Codigo = codigo;
            this.NomeTabela = "es1";
        }

        /// <summary>
        /// Used by the ListaPara* methods so each returned product keeps the table name of the
        /// instance that listed it.
        /// </summary>
        public Produto(string nomeTabela)
        {            
            this.NomeTabela = nomeTabela;
        }

        /// <summary>
        /// Finds a product through es1a by a bar code suffix, so the input "789" matches a stored
        /// "0000789". Only code and description come from the database. The bar code is the input
        /// itself, and the price, packaging and composition columns are literal zeros, so the row
        /// fits the column set that LocalizarProduto reads.
        /// </summary>
        public static Produto LocalizarPorCodigoBarra(string codigoBarra)
        {
            // A null input becomes an empty string, which matches every bar code through the
            // leading wildcard. Backslashes and single quotes are doubled so the text stays a
            // single string literal: O'B becomes O''B.
            string codigoBarraSeguro = (codigoBarra ?? string.Empty).Replace("\\", "\\\\").Replace("'", "''");

            // The input is placed twice: once as the returned es1_codbarra and once in the LIKE
            // pattern.
            return LocalizarProduto("select es1a.es1_cod, es1p.es1_desc, '" + codigoBarraSeguro + "' as es1_codbarra, 0 as es1_prvarejo, 0 as es1_prcompra, 0 as es1_qembc, 0 as es1_qembv, 0 as es1_composicaopdv, 0 as es1_composicaopdvpreco from es1a" +
                                    " inner join es1p on es1p.es1_cod = es1a.es1_cod" +
                                    " where es1a.es1_codbarra like '%" + codigoBarraSeguro + "'");
        }

        /// <summary>
        /// Looks up a product by its code within one company. It reads price, default bar code,
        /// description, packaging quantities and the two composition flags from es1 joined with
        /// es1p.
        /// </summary>
        public static Produto LocalizarPorCodigo(long codigo, int empresaCodigo)
        {
            return LocalizarProduto("select es1.es1_cod, es1.es1_prvarejo, es1p.es1_codbarra, es1p.es1_desc, es1_qembc, es1_qembv, es1_prcompra, es1_composicaopdv, es1_composicaopdvpreco from es1 " +
                                    "inner join es1p on es1p.es1_cod = es1.es1_cod " +
                                    String.Format(" where es1.es1_cod = {0} and es1.es1_empresa = {1}", codigo, empresaCodigo));
        }

        /// <summary>
        /// Shared mapper for the two single-product lookups. The query must return all nine columns
        /// read below, with these exact names.
        /// </summary>
        private static Produto LocalizarProduto(string query)
        {
            try
            {
                using (IDbConnection sqlConnection = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                using (IDataReader rs = EvneNex.DB.DBHelper.RecuperaReader(query, sqlConnection))
                {
                    // Only the first row is used, even when the bar code suffix matches several
                    // products.
                    if (rs.Read())
                    {
                        // The composition flags are true only when the column holds exactly 1. Any
                        // other integer, 0 or 2 for example, gives false.
                        return new Produto(rs.GetInt32(rs.GetOrdinal("es1_cod")))
                        {
                            PrecoVenda = rs.GetDecimal(rs.GetOrdinal("es1_prvarejo")),
                            CodigoBarraPadrao = rs.GetString(rs.GetOrdinal("es1_codbarra")),
                            Descricao = rs.GetString(rs.GetOrdinal("es1_desc")),
                            PrecoCompra = rs.GetDecimal(rs.GetOrdinal("es1_prcompra")),
                            QuantidadeEmbalagemCompra = rs.GetDecimal(rs.GetOrdinal("es1_qembc")),
                            QuantidadeEmbalagemVenda = rs.GetDecimal(rs.GetOrdinal("es1_qembv")),
                            RegistraComposicaoPdv = rs.GetInt32(rs.GetOrdinal("es1_composicaopdv")) == 1,
                            FormaPrecoPeloProdutoComposto = rs.GetInt32(rs.GetOrdinal("es1_composicaopdvpreco")) == 1,
                        };
                    }
                }
            }
            catch (Exception ex)
            {
                // Logs with the current method as context, then rethrows so the caller still sees
                // the original exception.
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }

            // Reached only when the query returned no row, so callers must handle null.
            return null;
        }

        /// <summary>
        /// Returns the retail price of one product in one company.
        /// </summary>
        public static decimal RecuperarPrecoVenda(long codigoProduto, int codigoEmpresa)
        {
            try
            {
                string query = string.Format("select es1_prvarejo from es1 where es1_cod = {0} and es1_empresa = {1} ", codigoProduto, codigoEmpresa);

                using (IDbConnection sqlConnection = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                using (IDataReader rs = EvneNex.DB.DBHelper.RecuperaReader(query, sqlConnection))
                {
                    if (rs.Read()) return rs.GetDecimal(rs.GetOrdinal("es1_prvarejo"));
                }
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }

            // A missing product and a stored price of zero both return 0.
            return 0;
        }

        /// <summary>
        /// Returns up to 100 distinct product codes that have log rows with no error code or with
        /// error 408, 500 or 599. Each product also carries its own pending log list.
        /// </summary>
        public static List<Produto> PendentesSincronizacaoScanntech()
        {
            try
            {
                List<Produto> produtos = new List<Produto>();

                // Grouping by es1_cod means a product with many pending logs uses only one of the
                // 100 slots.
                string query = $"select es1_cod from scanntech_produto_logs where (codigo_erro is null or codigo_erro in ('408','500','599')) group by es1_cod limit 100 ";

                using (IDbConnection sqlConnection = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                using (IDataReader rs = EvneNex.DB.DBHelper.RecuperaReader(query, sqlConnection))
                {
                    while (rs.Read())
                    {
                        Produto produto = new Produto(rs.GetInt32(rs.GetOrdinal("es1_cod")));
                        // Runs a separate query for each product while the outer reader is still
                        // open on its own connection.
                        produto.ScanntechProdutoLogs = ScanntechProdutoLog.PendentesSincronizacao(produto.Codigo);
                        produtos.Add(produto);
                    }
                }

                return produtos;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// True when no active es1 row for the product belongs to a company that has an active
        /// scanntech_locais entry. This is also true when the product code does not exist at all.
        /// </summary>
        public static bool InativoTodasEmpresasOuInexistenteScanntech(long produtoCodigo)
        {
            try
            {
                // The inner join drops companies without a scanntech_locais row. Limit 1 is enough
                // because only whether any row exists matters.
                string query = "select es1_cod from es1 inner join scanntech_locais l on l.emp_codigo = es1.es1_empresa";
                query = query + string.Format(" where es1.es1_ativo = '1' and l.ativo = 1 and es1.es1_cod = {0} limit 1", produtoCodigo);

                using (IDbConnection sqlConnection = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                using (IDataReader rs = EvneNex.DB.DBHelper.RecuperaReader(query, sqlConnection))
                {
                    // Read() returning false means no qualifying row, so the method answers true.
                    return !rs.Read();
                }
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Dispatches to one of four listings. Each returns at most 100 active products of the
        /// company starting at codigoInicial, then sets codigoInicial to the last code it read. The
        /// filter is es1_cod &gt;= codigoInicial, so the next call's first row is that same last
        /// code.
        /// </summary>
        public List<Produto> Ativos(ref long codigoInicial, long empresa, Produto.TipoLista tipoLista)
        {
            switch (tipoLista)
            {
                case Produto.TipoLista.CalculoMargemAplicada: return ListaParaCalculoMargemAplicada(ref codigoInicial, empresa);
                case Produto.TipoLista.CalculoPrecoSugestao: return ListaParaCalculoPrecoSugestao(ref codigoInicial, empresa);
                case Produto.TipoLista.ProcessamentoEstoque: return ListaParaProcessamentoEstoque(ref codigoInicial, empresa);
                case Produto.TipoLista.CalculoEstoqueClassificacaoAbc: return ListaParaCalculoEstoqueClassificacaoAbc(ref codigoInicial, empresa);
                // An unknown list type gives an empty list and leaves codigoInicial unchanged.
                default: return new List<Produto>();
            }
        }

        /// <summary>
        /// Counts every row of NomeTabela for the company, active or not. Returns 0 if the count
        /// row cannot be read.
        /// </summary>
        public int Quantidade(long codigoEmpresa)
        {
            try
            {
                int quantidade = 0;

                string query = "select count(es1_cod) as quantidade";
                query = query + " from " + this.NomeTabela;
                query = query + " where es1_empresa = " + codigoEmpresa.ToString();

                using (IDbConnection sqlConnection = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                using (IDataReader rs = EvneNex.DB.DBHelper.RecuperaReader(query, sqlConnection))
                {
                    if (rs.Read()) quantidade = rs.GetInt32(rs.GetOrdinal("quantidade"));
                }
                return quantidade;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Returns the smallest active code above zero for the company, or 0 when there is none.
        /// </summary>
        public long PrimeiroCodigoAtivo(long codigoEmpresa)
        {
            try
            {
                string query = string.Format("select es1_cod from {0} where es1_empresa = {1} and es1_ativo = 1 and es1_cod > 0 order by es1_cod limit 1", this.NomeTabela, codigoEmpresa);

                using (IDbConnection sqlConnection = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                using (IDataReader rs = EvneNex.DB.DBHelper.RecuperaReader(query, sqlConnection))
                {
                    return rs.Read() ? rs.GetInt32(rs.GetOrdinal("es1_cod")) : 0;
                }
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Returns the largest active code for the company, or 0 when there is none. Unlike
        /// PrimeiroCodigoAtivo it has no es1_cod &gt; 0 filter.
        /// </summary>
        public long UltimoCodigoAtivo(long codigoEmpresa)
        {
            try
            {
                string query = string.Format("select es1_cod from {0} where es1_empresa = {1} and es1_ativo = 1 order by es1_cod desc limit 1", this.NomeTabela, codigoEmpresa);

                using (IDbConnection sqlConnection = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                using (IDataReader rs = EvneNex.DB.DBHelper.RecuperaReader(query, sqlConnection))
                {
                    return rs.Read() ? rs.GetInt32(rs.GetOrdinal("es1_cod")) : 0;
                }
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Sets the ideal stock es1_es to days of turnover times daily turnover, rounded to a whole
        /// number. For example, 10 days at a turnover of 2.5 gives 25. Rows with zero turnover,
        /// zero days or inactive status keep their old value.
        /// </summary>
        public static void AtualizarEstoqueIdeal()
        {
            string query = "update es1 " +
                         " set es1_es = round(es1_diasgiro * es1_giro, 0)" +
                         " where es1_giro > 0 and es1_diasgiro > 0 and es1_ativo = 1";

            ExecutaQuery(query);
        }

        /// <summary>
        /// Derives es1_estcritico as a share of es1_es.
        /// </summary>
        public static void AtualizarEstoqueCritico()
        {
            // The parameter is a percentage. Dividing it by 100 turns 20 into 0.2 before it is put
            // into the SQL.
            float prEstCritico = LinearMonitorCommons.Helper.RecuperarParametro<float>("PR_EST_CRITICO");
            prEstCritico = prEstCritico / 100;

            string query = "UPDATE es1";
            query = query + " INNER JOIN es1p on es1.es1_cod = es1p.es1_cod";
            query = query + " LEFT JOIN st_familia f on f.tab_cod = es1p.es1_familia";
            query = query + " LEFT JOIN st_departamento d on d.tab_cod = es1p.es1_departamento";
            query = query + " LEFT JOIN st_secao s on s.tab_cod = es1p.es1_secao";
            // The share comes from the first positive percentage in this order: section,
            // department, family, then the global parameter. A zero parameter means a factor of 1.
            // For example, es1_es 40 with a section value of 30 gives ROUND(40 * 0.3) = 12. With
            // no section, department or family value and a zero parameter, the critical stock
            // equals es1_es. The invariant culture keeps the decimal point a dot.
            query = query + " SET es1.es1_estcritico = ROUND(es1.es1_es * if(s.estoque_critico> 0, s.estoque_critico/100, if(d.estoque_critico > 0, d.estoque_critico/100,if(f.estoque_critico > 0, f.estoque_critico/100,if(" + prEstCritico.ToString(System.Globalization.CultureInfo.InvariantCulture).Replace(",", ".") + " = 0,1, " + prEstCritico.ToString(System.Globalization.CultureInfo.InvariantCulture).Replace(",", ".") + ")))), 0)";
            query = query + " WHERE es1_giro > 0 and es1_diasgiro > 0 and es1_ativo = 1";

            // The WHERE filter matches AtualizarEstoqueIdeal, so only rows whose es1_es that
            // method recomputes are updated. For a correct base, it must run after
            // AtualizarEstoqueIdeal.
            ExecutaQuery(query);
        }

        /// <summary>
        /// Same rule as AtualizarEstoqueCritico, applied to es1_estminimo using the estoque_minimo
        /// columns and the PR_EST_MINIMO parameter.
        /// </summary>
        public static void AtualizarEstoqueMinimo()
        {
            float prEstMinimo = LinearMonitorCommons.Helper.RecuperarParametro<float>("PR_EST_MINIMO");
            prEstMinimo = prEstMinimo / 100;

            string query = "UPDATE es1";
            query = query + " INNER JOIN es1p on es1.es1_cod = es1p.es1_cod";
            query = query + " LEFT JOIN st_familia f on f.tab_cod = es1p.es1_familia";
            query = query + " LEFT JOIN st_departamento d on d.tab_cod = es1p.es1_departamento";
            query = query + " LEFT JOIN st_secao s on s.tab_cod = es1p.es1_secao";
            // With PR_EST_MINIMO set to 50 and no section, department or family value, es1_es 30
            // gives a minimum of ROUND(30 * 0.5) = 15.
            query = query + " SET es1.es1_estminimo = ROUND(es1.es1_es * if(s.estoque_minimo> 0, s.estoque_minimo/100, if(d.estoque_minimo > 0, d.estoque_minimo/100,if(f.estoque_minimo > 0, f.estoque_minimo/100,if( " + prEstMinimo.ToString(System.Globalization.CultureInfo.InvariantCulture).Replace(",", ".") + "  = 0,1,  " + prEstMinimo.ToString(System.Globalization.CultureInfo.InvariantCulture).Replace(",", ".") + " )))), 0)";
            query = query + " WHERE es1_giro > 0 and es1_diasgiro > 0 and es1_ativo = 1";

            ExecutaQuery(query);
        }

        /// <summary>
        /// Same rule again, for es1_estmaximo with the estoque_maximo columns and PR_EST_MAXIMO. A
        /// parameter of 150 becomes 1.5, so es1_es 20 gives a maximum of 30.
        /// </summary>
        public static void AtualizarEstoqueMaximo()
        {
            float prEstMaximo = LinearMonitorCommons.Helper.RecuperarParametro<float>("PR_EST_MAXIMO");
            prEstMaximo = prEstMaximo / 100;

            string query = "UPDATE es1";
            query = query + " INNER JOIN es1p on es1.es1_cod = es1p.es1_cod";
            query = query + " LEFT JOIN st_familia f on f.tab_cod = es1p.es1_familia";
            query = query + " LEFT JOIN st_departamento d on d.tab_cod = es1p.es1_departamento";
            query = query + " LEFT JOIN st_secao s on s.tab_cod = es1p.es1_secao";
            query = query + " SET es1.es1_estmaximo = ROUND(es1.es1_es * if(s.estoque_maximo> 0, s.estoque_maximo/100, if(d.estoque_maximo > 0, d.estoque_maximo/100,if(f.estoque_maximo > 0, f.estoque_maximo/100,if(" + prEstMaximo.ToString(System.Globalization.CultureInfo.InvariantCulture).Replace(",", ".") + " = 0,1, " + prEstMaximo.ToString(System.Globalization.CultureInfo.InvariantCulture).Replace(",", ".") + ")))), 0)";
            query = query + " WHERE es1_giro > 0 and es1_diasgiro > 0 and es1_ativo = 1";

            ExecutaQuery(query);
        }

        /// <summary>
        /// Lists the products of one company that are active, not suspended and flagged
        /// es1_pd_central = 1, with the full column set LocalizarListaProdutos needs.
        /// </summary>
        public static List<Produto> TodosParaReposicaoEstoque(Empresa empresa)
        {
            string query = "SELECT p.es1_desc, e.es1_empresa, e.es1_cod, e.es2_qatu, e.es1_estmaximo, e.es1_estminimo, e.es1_prcompra, e.es1_prvarejo, e.es1_qembc, e.es1_qembv, e.es1_um, e.es1_um2, e.es1_marcado, e.es1_impresso, e.es1_ultpreco, e.es1_hrpralterado, e.es1_dtpralterado, e.es1_dtalteracao, e.es1_hralteracao";
            query = query + " FROM es1 e";
            query = query + " INNER JOIN es1p p ON e.es1_cod = p.es1_cod";
            query = query + " WHERE e.es1_ativo=1 AND e.es1_suspenso=0 AND p.es1_pd_central = 1 AND e.es1_empresa = " + empresa.Codigo.ToString();

            return LocalizarListaProdutos(query);
        }

        /// <summary>
        /// Returns the unit of measure that one supplier uses for a product in a company, read from
        /// es1h.
        /// </summary>
        public static string UnidadeMedidaDoFornecedor(long codigoProduto, long codigoEmpresa, long codigoFornecedor)
        {
            try
            {
                string query = string.Format("select es1_um from es1h where cg2_cod = {0} and es1_cod = {1} and es1_empresa = {2}", codigoFornecedor, codigoProduto, codigoEmpresa);

                using (IDbConnection sqlConnection = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                using (IDataReader rs = EvneNex.DB.DBHelper.RecuperaReader(query, sqlConnection))
                {
                    // No matching row and a null es1_um both return the empty string, so callers
                    // cannot tell them apart.
                    if (!rs.Read()) return string.Empty;
                    if (!rs.IsDBNull(rs.GetOrdinal("es1_um"))) return rs.GetString(rs.GetOrdinal("es1_um"));
                }

                return string.Empty;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Lists, within one company, every product whose es1p.es1_semelhante equals the given
        /// code. The company filter is in the join, so products without an es1 row for that company
        /// are left out.
        /// </summary>
        public static List<Produto> LocalizarPorCodigoSemelhante(long codigoSemelhante, int codigoEmpresa)
        {
            string query = "select p.es1_desc, e.es1_empresa, e.es1_cod, e.es2_qatu, e.es1_estmaximo, e.es1_estminimo, e.es1_prcompra, e.es1_prvarejo, e.es1_qembc, e.es1_qembv, e.es1_um, e.es1_um2, e.es1_marcado, e.es1_impresso, e.es1_ultpreco, e.es1_hrpralterado, e.es1_dtpralterado, e.es1_dtalteracao, e.es1_hralteracao" +
                           " from es1p p " +
                           String.Format(" inner join es1 e on e.es1_cod = p.es1_cod and e.es1_empresa = {0}", codigoEmpresa) +
                           String.Format(" where p.es1_semelhante = {0}", codigoSemelhante);

            return LocalizarListaProdutos(query);
        }

        public static List<Produto> LocalizarListaProdutos(string query)
        {
            try
            {
                List<Produto> listaProduto = new List<Produto>();

                using (IDbConnection sqlConnection = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                using (IDataReader rs = EvneNex.DB.DBHelper.RecuperaReader(query, sqlConnection))
                {
                    while (rs.Read())
                    {
                        // Empresa goes through Convert.ToInt32 on the raw value, so any numeric
                        // column type is accepted. The two hour fields are parsed from text with
                        // the current culture.
                        Produto produto = new Produto()
                        {
                            Codigo = rs.GetInt32(rs.GetOrdinal("es1_cod")),
                            Empresa = Convert.ToInt32(rs.GetValue(rs.GetOrdinal("es1_empresa"))),
                            EstoqueAtual = rs.GetDecimal(rs.GetOrdinal("es2_qatu")),
                            EstoqueMaximo = rs.GetDecimal(rs.GetOrdinal("es1_estmaximo")),
                            EstoqueMinimo = rs.GetDecimal(rs.GetOrdinal("es1_estminimo")),
                            PrecoCompra = rs.GetDecimal(rs.GetOrdinal("es1_prcompra")),
                            PrecoVenda = rs.GetDecimal(rs.GetOrdinal("es1_prvarejo")),
                            QuantidadeEmbalagemCompra = rs.GetDecimal(rs.GetOrdinal("es1_qembc")),
                            QuantidadeEmbalagemVenda = rs.GetDecimal(rs.GetOrdinal("es1_qembv")),
                            UnidadeMedidaCompra = rs.GetString(rs.GetOrdinal("es1_um2")),
                            UnidadeMedidaVenda = rs.GetString(rs.GetOrdinal("es1_um")),
                            Descricao = rs.GetString(rs.GetOrdinal("es1_desc")),
                            UltimoPrecoVenda = rs.GetDecimal(rs.GetOrdinal("es1_ultpreco")),
                            HoraAlteracaoPreco = DateTime.Parse(rs.GetString(rs.GetOrdinal("es1_hrpralterado"))),
                            HoraPrecoAlterado = DateTime.Parse(rs.GetString(rs.GetOrdinal("es1_hralteracao"))),
                            Marcado = rs.GetInt32(rs.GetOrdinal("es1_marcado")) == 1,
                            Impresso = rs.GetInt32(rs.GetOrdinal("es1_impresso")) == 1,
                        };

                        // Only the two date columns are checked for null. When null, the property
                        // keeps DateTime's default value.
                        if(!rs.IsDBNull(rs.GetOrdinal("es1_dtpralterado"))) produto.DataAlteracaoPreco = rs.GetDateTime(rs.GetOrdinal("es1_dtpralterado"));
                        if (!rs.IsDBNull(rs.GetOrdinal("es1_dtalteracao"))) produto.DataPrecoAlterado = rs.GetDateTime(rs.GetOrdinal("es1_dtalteracao"));

                        produto.AlimentaValoresCorrentes(rs);

                        listaProduto.Add(produto);
                    }
                }

                return listaProduto;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Returns true or throws. Booleans are stored as 1 and 0, and the string columns pass no
        /// type name.
        /// </summary>
        public bool Gravar()
        {
            try
            {
                // campos is inherited and reused, so it is cleared first to keep columns from an
                // earlier call on the same object from being saved again.
                campos.Clear();
                campos.Add(new LinearMonitorCommons.Model.Campo("es1_cod", this.Codigo, "Integer"));
                campos.Add(new LinearMonitorCommons.Model.Campo("es1_empresa", this.Empresa, "Integer"));
                campos.Add(new LinearMonitorCommons.Model.Campo("es2_qatu", this.EstoqueAtual, "Decimal"));
                campos.Add(new LinearMonitorCommons.Model.Campo("es1_estmaximo", this.EstoqueMaximo, "Decimal"));
                campos.Add(new LinearMonitorCommons.Model.Campo("es1_estminimo", this.EstoqueMinimo, "Decimal"));
                campos.Add(new LinearMonitorCommons.Model.Campo("es1_prcompra", this.PrecoCompra, "Decimal"));
                campos.Add(new LinearMonitorCommons.Model.Campo("es1_prvarejo", this.PrecoVenda, "Decimal"));
                campos.Add(new LinearMonitorCommons.Model.Campo("es1_qembc", this.QuantidadeEmbalagemCompra, "Decimal"));
                campos.Add(new LinearMonitorCommons.Model.Campo("es1_qembv", this.QuantidadeEmbalagemVenda, "Decimal"));
                campos.Add(new LinearMonitorCommons.Model.Campo("es1_giro", this.GiroDiario, "Decimal"));
                campos.Add(new LinearMonitorCommons.Model.Campo("es1_um2", this.UnidadeMedidaCompra));
                campos.Add(new LinearMonitorCommons.Model.Campo("es1_um", this.UnidadeMedidaVenda));
                campos.Add(new LinearMonitorCommons.Model.Campo("es1_desc", this.Descricao));
                campos.Add(new LinearMonitorCommons.Model.Campo("es1_ultpreco", this.UltimoPrecoVenda, "Decimal"));
                campos.Add(new LinearMonitorCommons.Model.Campo("es1_hrpralterado", this.HoraAlteracaoPreco, "DateTime"));
                campos.Add(new LinearMonitorCommons.Model.Campo("es1_dtpralterado", this.DataAlteracaoPreco, "Date"));
                campos.Add(new LinearMonitorCommons.Model.Campo("es1_prsugestao", this.PrecoSugestao, "Decimal"));
                campos.Add(new LinearMonitorCommons.Model.Campo("es1_prsugestaomedia", this.PrecoSugestaoMedia, "Decimal"));
                campos.Add(new LinearMonitorCommons.Model.Campo("es1_ultmargem", this.MargemLucroAplicada, "Decimal"));
                campos.Add(new LinearMonitorCommons.Model.Campo("es1_marcado", this.Marcado ? 1 : 0, "Integer"));
                campos.Add(new LinearMonitorCommons.Model.Campo("es1_impresso", this.Impresso ? 1 : 0, "Integer"));

                string filtroGravar = "";
                // Only an object whose Id is not zero gets a filter on code and company. The
                // ListaPara* methods set Id to Codigo, so products they return get this filter.
                // Other products pass an empty filter.
                if (this.Id != 0)
                {
                    filtroGravar = string.Format("es1_cod = {0}  and es1_empresa = {1}", this.Codigo, this.Empresa);
                }

                this.Salvar(this, filtroGravar);

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Stores the ABC quantity, today's date and the class written as classification followed
        /// by subclass, so A and 1 become A1. The row is updated only when its last classification
        /// is at least PROD_CLASS_ABC_DIAS_RECLASS days old or has never been set.
        /// </summary>
        public static void AtualizarCurvaAbc(ProdutoCurvaABC produto)
        {
            DateTime dataPermissaoAtualizar = LinearMonitorCommons.Helper.DataSistema();
            // Subtracting the parameter from the system date gives the cutoff. With 30 days, a row
            // classified 40 days ago is updated and one classified 10 days ago is left as it is.
            dataPermissaoAtualizar = dataPermissaoAtualizar.AddDays((LinearMonitorCommons.Helper.RecuperarParametro<int>("PROD_CLASS_ABC_DIAS_RECLASS")) * -1);

            string queryUPDATE = "update es1";
            // The quantity is written with the invariant culture and any comma becomes a dot, so
            // the SQL number is valid whatever the machine's culture.
            queryUPDATE = queryUPDATE + string.Format(" set es1_classeabcqtde = {0}, es1_classeabcdata = '{1}', es1_classeabc = '{2}{3}'", produto.Quantidade.ToString(System.Globalization.CultureInfo.InvariantCulture).Replace(',', '.'), LinearMonitorCommons.Helper.FormataData(LinearMonitorCommons.Helper.DataSistema(), 0), produto.Classificacao, produto.SubClasse);
            queryUPDATE = queryUPDATE + string.Format(" where es1_empresa = {0} and es1_cod = {1} and (es1_classeabcdata <= '{2}' or es1_classeabcdata is null)", produto.CodigoEmpresaProduto, produto.CodigoProduto, LinearMonitorCommons.Helper.FormataData(dataPermissaoAtualizar, 0));

            EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(queryUPDATE, false, null);
        }

        #region " Funções privadas "

        /// <summary>
        /// Lists up to 100 active products with cost, retail, purchase, last margin and suggested
        /// price, starting at codigoInicial. It sets Id to Codigo and moves codigoInicial to the
        /// last code read.
        /// </summary>
        private List<Produto> ListaParaCalculoMargemAplicada(ref long codigoInicial, long empresa)
        {
            try
            {
                List<Produto> listaProduto = new List<Produto>();

                string query = "select es1_cod, es1_empresa, es1_prcusto, es1_prvarejo, es1_prcompra, es1_ultmargem, es1_prsugestao";
                query = query + " from " + this.NomeTabela;

                // The lower bound is inclusive, and the ORDER BY keeps codes ascending so the last
                // row read is the highest code in the block.
                query = query + string.Format(" where es1_ativo = 1 and es1_empresa = {0} and es1_cod >= {1}", empresa, codigoInicial);
                query = query + " group by es1_cod, es1_empresa";
                query = query + " order by es1_cod, es1_empresa";
                // Fixes the block size at 100. A block with fewer rows means no higher codes
                // remain for the company.
                query = query + " limit 100";

                using (IDbConnection sqlConnection = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                using (IDataReader rs = EvneNex.DB.DBHelper.RecuperaReader(query, sqlConnection))
                {
                    while (rs.Read())
                    {
                        Produto produto = new Produto(this.NomeTabela)
                        {
                            Empresa = rs.GetInt32(rs.GetOrdinal("es1_empresa")),
                            Codigo = rs.GetInt32(rs.GetOrdinal("es1_cod")),
                            PrecoCusto = rs.GetDecimal(rs.GetOrdinal("es1_prcusto")),
                            PrecoVenda = rs.GetDecimal(rs.GetOrdinal("es1_prvarejo")),
                            PrecoCompra = rs.GetDecimal(rs.GetOrdinal("es1_prcompra")),
                            MargemLucroAplicada = rs.GetDecimal(rs.GetOrdinal("es1_ultmargem")),
                            PrecoSugestao = rs.GetDecimal(rs.GetOrdinal("es1_prsugestao")),
                        };
                        // Sets Id so that a later Gravar on this object adds the code and company
                        // filter.
                        produto.Id = produto.Codigo;
                        produto.AlimentaValoresCorrentes(rs);

                        listaProduto.Add(produto);

                        // The ref argument advances on every row, so after the loop it holds the
                        // highest code returned. On an empty result it keeps its input value.
                        codigoInicial = produto.Id;
                    }
                }

                return listaProduto;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Paging listing that fills only code and company. es1_giro is selected but not mapped to
        /// a property.
        /// </summary>
        private List<Produto> ListaParaProcessamentoEstoque(ref long codigoInicial, long empresa)
        {
            try
            {
                List<Produto> listaProduto = new List<Produto>();

                string query = "select es1_cod, es1_empresa, es1_giro";
                query = query + " from " + this.NomeTabela;

                query = query + string.Format(" where es1_ativo = 1 and es1_empresa = {0} and es1_cod >= {1}", empresa, codigoInicial);
                query = query + " group by es1_cod, es1_empresa";
                query = query + " order by es1_cod, es1_empresa";
                query = query + " limit 100";

                using (IDbConnection sqlConnection = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                using (IDataReader rs = EvneNex.DB.DBHelper.RecuperaReader(query, sqlConnection))
                {
                    while (rs.Read())
                    {
                        Produto produto = new Produto(this.NomeTabela)
                        {
                            Empresa = rs.GetInt32(rs.GetOrdinal("es1_empresa")),
                            Codigo = rs.GetInt32(rs.GetOrdinal("es1_cod"))
                        };
                        produto.Id = produto.Codigo;
                        produto.AlimentaValoresCorrentes(rs);

                        listaProduto.Add(produto);

                        codigoInicial = produto.Id;
                    }
                }

                return listaProduto;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Paging listing that loads cost, average cost, purchase price, commercial margin and both
        /// suggested prices for the suggested-price calculation. It uses the same block and ref
        /// rules as the other listings.
        /// </summary>
        private List<Produto> ListaParaCalculoPrecoSugestao(ref long codigoInicial, long empresa)
        {
            try
            {
                List<Produto> listaProduto = new List<Produto>();

                string query = "select es1_cod, es1_empresa, es1_prcusto, es1_prcustomedio, es1_prcompra, es1_margemcom, es1_prsugestao, es1_prsugestaomedia";
                query = query + " from " + this.NomeTabela;

                query = query + string.Format(" where es1_ativo = 1 and es1_empresa = {0} and es1_cod >= {1}", empresa, codigoInicial);
                query = query + " group by es1_cod, es1_empresa";
                query = query + " order by es1_cod, es1_empresa";
                query = query + " limit 100";

                using (IDbConnection sqlConnection = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                using (IDataReader rs = EvneNex.DB.DBHelper.RecuperaReader(query, sqlConnection))
                {
                    while (rs.Read())
                    {
                        Produto produto = new Produto(this.NomeTabela)
                        {
                            Empresa = rs.GetInt32(rs.GetOrdinal("es1_empresa")),
                            Codigo = rs.GetInt32(rs.GetOrdinal("es1_cod")),
                            PrecoCusto = rs.GetDecimal(rs.GetOrdinal("es1_prcusto")),
                            PrecoCustoMedio = rs.GetDecimal(rs.GetOrdinal("es1_prcustomedio")),
                            PrecoCompra = rs.GetDecimal(rs.GetOrdinal("es1_prcompra")),
                            MargemComercializacao = rs.GetDecimal(rs.GetOrdinal("es1_margemcom")),
                            PrecoSugestao = rs.GetDecimal(rs.GetOrdinal("es1_prsugestao")),
                            PrecoSugestaoMedia = rs.GetDecimal(rs.GetOrdinal("es1_prsugestaomedia"))
                        };
                        produto.Id = produto.Codigo;
                        produto.AlimentaValoresCorrentes(rs);

                        listaProduto.Add(produto);

                        codigoInicial = produto.Id;
                    }
                }

                return listaProduto;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Paging listing limited to products with positive turnover and a non-null class. Besides
        /// the class, it loads minimum stock, maximum stock and daily turnover.
        /// </summary>
        private List<Produto> ListaParaCalculoEstoqueClassificacaoAbc(ref long codigoInicial, long empresa)
        {
            try
            {
                List<Produto> listaProduto = new List<Produto>();

                // left(es1_classeabc,1) keeps only the class letter of values such as A1 written
                // by AtualizarCurvaAbc.
                string query = "select es1_cod, es1_empresa, es1_giro, es1_estminimo, es1_estmaximo, left(es1_classeabc,1) as es1_classeabc";
                query = query + " from " + this.NomeTabela;

                query = query + string.Format(" where es1_ativo = 1 and es1_empresa = {0} and es1_cod >= {1} and es1_giro is not null and es1_giro > 0 and es1_classeabc is not null", empresa, codigoInicial);
                query = query + " group by es1_cod, es1_empresa";
                query = query + " order by es1_cod, es1_empresa";
                query = query + " limit 100";

                using (IDbConnection sqlConnection = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                using (IDataReader rs = EvneNex.DB.DBHelper.RecuperaReader(query, sqlConnection))
                {
                    while (rs.Read())
                    {
                        Produto produto = new Produto(this.NomeTabela)
                        {
                            Empresa = rs.GetInt32(rs.GetOrdinal("es1_empresa")),
                            Codigo = rs.GetInt32(rs.GetOrdinal("es1_cod")),
                            EstoqueMinimo = rs.GetDecimal(rs.GetOrdinal("es1_estminimo")),
                            EstoqueMaximo = rs.GetDecimal(rs.GetOrdinal("es1_estmaximo")),
                            GiroDiario = rs.GetDecimal(rs.GetOrdinal("es1_giro")), 
                        };
                        
                        // GetChar reads the one-character class. A null is excluded by the WHERE
                        // filter, but an empty string is not.
                        char d = rs.GetChar(rs.GetOrdinal("es1_classeabc"));

                        // A letter other than A, B or C matches no case, and ClasseAbc keeps the
                        // enum default, Classe.A.
                        switch (d)
                        {
                            case 'A':
                                produto.ClasseAbc = Produto.Classe.A;
                                break;
                            case 'B':
                                produto.ClasseAbc = Produto.Classe.B;
                                break;
                            case 'C':
                                produto.ClasseAbc = Produto.Classe.C;
                                break;
                        }

                        // Id and codigoInicial follow the same rule as in the other listings, so a
                        // later call resumes from this row.
                        produto.Id = produto.Codigo;
                        produto.AlimentaValoresCorrentes(rs);

                        listaProduto.Add(produto);

                        codigoInicial = produto.Id;
                    }
                }

                return listaProduto;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        #endregion
    }
}
