/*
 * Loads product rows from table es1p into Produto objects and writes them back through BaseModel.
 * Every read builds a select string and passes it to LocalizarPorQuery, which opens a system
 * connection, gets a reader and has ConstruirProdutos turn each row into an object; both are
 * disposed when the using block ends. Writes fill the inherited campos list with column/value
 * pairs, then call the base Salvar.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Runtime.Serialization;
using EvneNex.DB;
using EvneNex.Model;

namespace DorveTo.Model
{
    [DataContract]
    public class Produto : BaseModel
    {
        #region Construtor

        public Produto() : base()
        {
            // The key is not auto-increment, so its value comes from Codigo, which Gravar sends as
            // es1_cod.
            this.NomeTabela = "es1p";
            this.NomeCampoId = "es1_cod";
            this.IdAutoIncrement = false;
        }

        #endregion Construtor

        #region Propriedades

        [DataMember(Name = "codigo")]
        public long Codigo { get; set; }

        [DataMember(Name = "descricao")]
        public string Descricao { get; set; }

        #endregion Propriedades

        #region Métodos Públicos

        public static Produto LocalizarPorCodigo(long codigo)
        {
            try
            {
                // FirstOrDefault gives null when no row matches the code.
                return LocalizarPorQuery("select * from es1p" +
                         " where es1_cod = " + codigo)
                         .FirstOrDefault();
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static List<Produto> LocalizarPorParametros(List<ParametroBusca> parametros)
        {
            try
            {
                // The criterion text from the base helper is placed after "where" exactly as
                // returned.
                string criterio = BaseModel.MontarCriterioPorParametros(parametros);

                return LocalizarPorQuery(String.Format("select * from es1p where {0}", criterio));
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static List<Produto> Todos(int limit = 0)
        {
            try
            {
                string query = "select * from es1p ";

                if (limit > 0)
                {
                    query += " limit " + limit;
                }

                return LocalizarPorQuery(query);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static List<Produto> LocalizarPorQuery(string query)
        {
            List<Produto> produtos = new List<Produto>();

            try
            {
                using (IDbConnection conn = DBHelper.ConexaoBD(BancoConexao.ConexaoSistema))
                using (IDataReader reader = DBHelper.RecuperaReader(query, conn))
                {
                    produtos = ConstruirProdutos(reader);
                }
            }
            catch (Exception)
            {
                throw;
            }

            return produtos;
        }

        public bool Gravar()
        {
            // The key is sent with the "Integer" type hint. The method returns true whatever
            // Salvar reports.
            this.campos.Add(new Campo("es1_cod", this.Codigo, "Integer"));
            this.campos.Add(new Campo("es1_desc", this.Descricao));

            base.Salvar(this);

            return true;
        }

        public bool AtualizarAtributos(Produto produto)
        {
            // Clearing campos means only these two fields are sent. The key comes from this
            // object, but the description comes from the argument.
            this.campos.Clear();
            this.campos.Add(new Campo("es1_cod", this.Codigo, "Integer"));
            this.campos.Add(new Campo("es1_desc", produto.Descricao));

            // Success means Salvar returned a count above zero.
            return base.Salvar((IDbConnection)null) > 0;
        }

        #endregion Métodos Públicos

        #region Métodos Privados Estáticos

        /// <summary>
        /// Monta a Lista de Produtos através do Objeto DataReader.
        /// </summary>
        private static List<Produto> ConstruirProdutos(IDataReader reader)
        {
            List<Produto> produtos = new List<Produto>();

            try
            {
                while (reader.Read())
                {
                    Produto produto = new Produto();

                    // Id and Codigo both come from es1_cod, because the product code is the table
                    // key.
                    produto.Id = reader.GetInt64(reader.GetOrdinal("es1_cod"));

                    produto.Codigo = reader.GetInt64(reader.GetOrdinal("es1_cod"));
                    produto.Descricao = reader.GetString(reader.GetOrdinal("es1_desc"));


                    // This runs after the fields are set, while the reader is still on the current
                    // row.
                    produto.AlimentaValoresCorrentes(reader);

                    produtos.Add(produto);
                }
            }
            catch (Exception ex)
            {
                // The error is logged with the current method, then rethrown with its stack
                // intact.
                DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
                throw;
            }

            return produtos;
        }
        #endregion Métodos Privados Estáticos

    }

}
