/*
 * Handles scheduled price changes kept in es1f. Pendentes lists the unapplied changes whose date
 * has arrived, and MarcarComoAlterado flags a change as applied so that later Pendentes calls
 * leave it out. Each change carries product, region, company, new and last price, and flags read
 * from integer columns. It also carries the product name and similar-product code from es1p and
 * the user from usuario.
 */
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Text;
using EvneNex.DB;

namespace MideZo.Model
{
    public class PrecoFuturo
    {
        public Usuario Usuario { get; set; }
        public long CodigoProduto { get; set; }
        public int CodigoEmpresa { get; set; }
        public int CodigoRegiao { get; set; }
        public decimal PrecoVenda { get; set; }
        public bool AtualizarSemelhante { get; set; }
        public decimal UltimoPreco { get; set; }
        public DateTime DataAlteracao { get; set; }
        public bool ProdutoComposto { get; set; }
        public bool RegistraComposicaoPdv { get; set; }
        public bool FormaPrecoPeloProdutoComposto { get; set; }
        public string NomeProduto { get; set; }
        public int CodigoSemelhante { get; set; }

        /// <summary>
        /// Starts with an empty Usuario so the property is not null on instances built without one.
        /// </summary>
        public PrecoFuturo()
        {
            this.Usuario = new Usuario();
        }

        /// <summary>
        /// Returns, in reader order, the changes with es1_alterado 0, or an empty list when none
        /// qualify. The inner joins drop any change whose product or user row is missing. Errors
        /// are logged and rethrown.
        /// </summary>
        public static List<PrecoFuturo> Pendentes()
        {
            try
            {
                List<PrecoFuturo> lista = new List<PrecoFuturo>();

                string sql = "select u.us_sigla, f.es1_cod, f.es1_regiao, f.es1_prvarejo, f.es1_empresa, f.es1_atusem, f.es1_ultpreco, f.es1_dtaltera, f.es1_prodcomp, f.es1_expcomppdv, f.es1_expcomppdvpreco, p.es1_desc, p.es1_semelhante, f.us_cod";
                sql += " from es1f f";
                sql += " inner join es1p p on p.es1_cod = f.es1_cod";
                sql += " inner join usuario u on u.us_cod = f.us_cod";
                // Compares with the formatted value of Helper.DataSistema using <=, so a change
                // dated on the system date already counts as due.
                sql += " where f.es1_dtaltera <= '" + Helper.FormataData(Helper.DataSistema()) + "' and f.es1_alterado = 0";

                using (IDbConnection cnn = LinearMonitorCommons.DB.DBHelper.ConexaoBD())
                {
                    using (IDataReader reader = EvneNex.DB.DBHelper.RecuperaReader(sql, cnn, -1, CommandBehavior.Default))
                    {
                        while (reader.Read())
                        {
                            // Each row runs its own Usuario lookup by us_cod. Flag columns count
                            // as true only when they equal 1.
                            PrecoFuturo preco = new PrecoFuturo()
                            {
                                Usuario = Usuario.LocalizarPorCodigo(reader.GetInt32(reader.GetOrdinal("us_cod"))),
                                CodigoProduto = reader.GetInt32(reader.GetOrdinal("es1_cod")),
                                CodigoRegiao = reader.GetInt32(reader.GetOrdinal("es1_regiao")),
                                CodigoEmpresa = reader.GetInt32(reader.GetOrdinal("es1_empresa")),
                                UltimoPreco = reader.GetDecimal(reader.GetOrdinal("es1_ultpreco")),
                                DataAlteracao = reader.GetDateTime(reader.GetOrdinal("es1_dtaltera")),
                                NomeProduto = reader.GetString(reader.GetOrdinal("es1_desc")),
                                CodigoSemelhante = reader.GetInt32(reader.GetOrdinal("es1_semelhante")),
                                ProdutoComposto = reader.GetInt32(reader.GetOrdinal("es1_prodcomp")) == 1,
                                AtualizarSemelhante = reader.GetInt32(reader.GetOrdinal("es1_atusem")) == 1,
                                RegistraComposicaoPdv = reader.GetInt32(reader.GetOrdinal("es1_expcomppdv")) == 1,
                                FormaPrecoPeloProdutoComposto = reader.GetInt32(reader.GetOrdinal("es1_expcomppdvpreco")) == 1,
                                PrecoVenda = reader.GetDecimal(reader.GetOrdinal("es1_prvarejo"))
                            };

                            lista.Add(preco);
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

        /// <summary>
        /// Sets es1_alterado to 1 on unflagged rows that match the company, product and this
        /// change's date. Region is not part of the match, so the changes for every region of that
        /// product on that date are flagged together. Exceptions are not caught here.
        /// </summary>
        public void MarcarComoAlterado()
        {
            EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("update es1f set es1_alterado = 1"
                                                    + string.Format(" where es1_empresa = {0} and es1_dtaltera = '{1}' and es1_alterado = 0 and es1_cod = {2}"
                                                                                       , this.CodigoEmpresa
                                                                                       , Helper.FormataData(this.DataAlteracao)
                                                                                       , this.CodigoProduto), false);
        }
    }
}
