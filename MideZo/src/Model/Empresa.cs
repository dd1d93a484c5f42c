/*
 * Loads company records from table empresa and answers lookups by code or CNPJ. Todas and Matriz
 * read the basic columns through RetornaEmpresas. TodasComMovimentoEstoque narrows Todas down to
 * companies that have a recent monthly stock-movement table, caching the result for a day.
 * ObterCadastroEmpresa keeps a process-wide list of companies loaded with razão and fantasia,
 * filling it from the database on a miss; ObterNome, ObterCodigo and ObterCnpj each read one field
 * from its result. RetornaCodigoLocalScanntech reads a single value from scanntech_locais.
 */
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Text;
using EvneNex.DB;
using System.Runtime.Caching;

namespace MideZo.Model
{
    public class Empresa : BaseModel
    {
        #region Propriedades

        public long Codigo { get; set; }
        public string Cnpj { get; set; }
        public string Emp_Cgc { get; set; }
        public string Emp_Razao { get; set; }
        public string Emp_Fantasia { get; set; }
        public bool CentralDistribuicao { get; set; }

        #endregion

        #region Construtores

        /// <summary>
        /// Created lazily by ObterCadastroEmpresa and only ever added to. Nothing in this class
        /// removes entries, so a loaded company stays cached for the life of the process.
        /// </summary>
        private static List<Empresa> _listaEmpresas;

        public Empresa() { }

        public Empresa(long codigo)
        {
            Codigo = codigo;
        }
        #endregion

        #region Métodos        

        public static List<Empresa> Todas()
        {
            string query = "select emp_codigo, emp_cgc, emp_centdist from empresa order by emp_codigo";
            return RetornaEmpresas(query);
        }

        /// <summary>
        /// Keeps a company when a table named from its code and a month exists, checking the
        /// current month and the four before it. For code 7 it looks for mov007estoqueMMyy with
        /// each of those months; PadLeft only pads, so code 1234 gives mov1234estoque followed by
        /// the month. The list is cached under a fixed key for one day from its creation, an empty
        /// list included, and every caller within that day gets the same list instance.
        /// </summary>
        public static List<Empresa> TodasComMovimentoEstoque()
        {
            var cache = MemoryCache.Default;
            if (cache.Contains("TodasComMovimentoEstoque"))
            {
                return (List<Empresa>)cache.Get("TodasComMovimentoEstoque");
            }
            List<Empresa> resultado = new List<Empresa>();
            try
            {
                foreach (Empresa empresa in Todas())
                {
                    DateTime mesReferencia = DateTime.Now;
                    for (int i = 0; i < 5; i++)
                    {
                        // Skips the table check for a company already in the result.
                        if (resultado.Where(x => x.Codigo == empresa.Codigo).ToList().Count == 0)
                        {
                            string codigo = Convert.ToString(empresa.Codigo);
                            if (TabelaExiste("mov" + codigo.PadLeft(3, '0') + "estoque" + mesReferencia.ToString("MM") + mesReferencia.ToString("yy")))
                            {
                                resultado.Add(empresa);
                                break;
                            }
                        }
                        mesReferencia = mesReferencia.AddMonths(-1);
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
            // Nothing is cached if Todas or TabelaExiste throws, since the exception leaves before
            // this line.
            cache.Add("TodasComMovimentoEstoque", resultado, DateTimeOffset.Now.AddDays(1));
            return resultado;
        }

        /// <summary>
        /// Returns the company with the lowest emp_codigo, or null when the table is empty.
        /// </summary>
        public static Empresa Matriz()
        {
            string query = "select emp_codigo,emp_cgc,emp_centdist from empresa order by emp_codigo limit 1";

            List<Empresa> empresas = RetornaEmpresas(query);

            if (empresas.Count > 0)
            {
                return empresas[0];
            }

            return null;
        }

        /// <summary>
        /// Returns 0 when the company has no scanntech_locais row or its code is null. If several
        /// rows exist, only the first is read.
        /// </summary>
        public static long RetornaCodigoLocalScanntech(int empresaCodigo)
        {
            int codigoLocalScanntech = 0;

            try
            {
                string query = string.Format("select codigo_local_scanntech from scanntech_locais where emp_codigo = {0}", empresaCodigo);

                using (IDbConnection conexao = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
                {
                    using (IDataReader dr = EvneNex.DB.DBHelper.RecuperaReader(query, conexao))
                    {
                        if (dr.Read() && !dr.IsDBNull(dr.GetOrdinal("codigo_local_scanntech")))
                        {
                            codigoLocalScanntech = dr.GetInt32(dr.GetOrdinal("codigo_local_scanntech"));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }

            return codigoLocalScanntech;
        }
        /// <summary>
        /// The query must select emp_codigo, emp_cgc and emp_centdist. The CNPJ goes into Cnpj
        /// rather than Emp_Cgc, and CentralDistribuicao is true only when emp_centdist is exactly
        /// 1.
        /// </summary>
        private static List<Empresa> RetornaEmpresas(string query)
        {
            try
            {
                List<Empresa> lista = new List<Empresa>();

                using (IDbConnection conexao = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
                {
                    using (var dr = EvneNex.DB.DBHelper.RecuperaReader(query, conexao))
                    {
                        while (dr.Read())
                        {
                            Empresa Empresa = new Empresa()
                            {
                                Codigo = dr.GetInt32(dr.GetOrdinal("emp_codigo")),
                                Cnpj = dr.GetString(dr.GetOrdinal("emp_cgc")),
                                CentralDistribuicao = dr.GetInt32(dr.GetOrdinal("emp_centdist")) == 1
                            };

                            lista.Add(Empresa);
                        }
                    }
                }

                return lista;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }
        #endregion Métodos

        #region Busca

        /// <summary>
        /// A code above -1 selects by code and ignores cnpj_; otherwise the CNPJ is used. The loop
        /// looks in the cached list first. On a miss it queries the database, adds the row it finds
        /// and loops again, so the lookup returns the cached instance. When the database has no row
        /// it leaves with null. Razão and fantasia are stored upper-cased.
        /// </summary>
        public static Empresa ObterCadastroEmpresa(long codigo_ = -1, string cnpj_ = null)
        {
            if (_listaEmpresas == null) { _listaEmpresas = new List<Empresa>(); }

            Empresa empresa = null;

            try
            {
                while (true)
                {
                    if (_listaEmpresas.Any())
                    {
                        if (codigo_ > -1)
                            empresa = _listaEmpresas.Where(p => p.Codigo == codigo_).FirstOrDefault();
                        else
                            empresa = _listaEmpresas.Where(p => p.Emp_Cgc == cnpj_).FirstOrDefault();
                    }

                    if (empresa == null)
                    {
                        StringBuilder query = new StringBuilder("select emp_codigo,emp_razao,emp_fantasia,emp_cgc from empresa where 1=1 and");
                        // In the CNPJ, backslashes and single quotes are doubled before it is
                        // placed in quotes, and a null CNPJ is queried as an empty string.
                        if (codigo_ > -1)
                            query.Append(" emp_codigo = " + codigo_.ToString());
                        else
                            query.Append(" emp_cgc = '" + (cnpj_ ?? string.Empty).Replace("\\", "\\\\").Replace("'", "''") + "'");

                        using (IDbConnection conexao = EvneNex.DB.DBHelper.ConexaoBD(EvneNex.DB.BancoConexao.velrivel))
                        {
                            using (IDataReader dr = EvneNex.DB.DBHelper.RecuperaReader(query.ToString(), conexao))
                            {
                                if (dr.Read())
                                {
                                    Empresa empresaNova = new Empresa();
                                    empresaNova.Codigo = dr.GetInt64(dr.GetOrdinal("emp_codigo"));
                                    empresaNova.Emp_Razao = dr.GetString(dr.GetOrdinal("emp_razao")).ToUpper();
                                    empresaNova.Emp_Fantasia = dr.GetString(dr.GetOrdinal("emp_fantasia")).ToUpper();
                                    empresaNova.Emp_Cgc = dr.GetString(dr.GetOrdinal("emp_cgc"));

                                    _listaEmpresas.Add(empresaNova);
                                    continue;
                                }
                            }
                        }
                    }
                    break;
                }
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }

            return empresa;
        }

        /// <summary>
        /// Falls back to "NÃO ENCONTRADO" only when a company is found with an empty razão. An
        /// unknown CNPJ makes ObterCadastroEmpresa return null, so reading Emp_Razao throws, and
        /// that exception is logged and rethrown.
        /// </summary>
        public static string ObterNome(string cnpj)
        {
            try
            {
                string nomeEmpresa = ObterCadastroEmpresa(-1, cnpj).Emp_Razao;

                if (string.IsNullOrEmpty(nomeEmpresa))
                    nomeEmpresa = "NÃO ENCONTRADO";

                return nomeEmpresa;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// As with ObterNome, an unknown CNPJ ends in an exception that is logged and rethrown
        /// rather than in a default code.
        /// </summary>
        public static long ObterCodigo(string cnpj)
        {
            try
            {
                return ObterCadastroEmpresa(-1, cnpj).Codigo;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Looks up by code, so any code of 0 or more is searched in the cache and then the
        /// database. An unknown code throws in the same way.
        /// </summary>
        public static string ObterCnpj(int codigoEmpresa)
        {
            try
            {
                return ObterCadastroEmpresa(codigoEmpresa, null).Emp_Cgc;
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
