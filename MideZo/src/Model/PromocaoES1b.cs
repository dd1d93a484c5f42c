/*
 * Writes fixed-price product rows to the es1b table from an external promotion, one row per
 * locally known product of its condition items. GravarPromocoesScanntech filters and deduplicates
 * the products, reactivating rows that already exist. It creates a new PromocaoES1b for each
 * remaining product, and that object's Gravar draws the next es1_num and inserts the row. Static
 * helpers deactivate rows by external id and read the external id stored under an es1_num.
 */
using MideZo.Model.Scanntech;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using EvneNex.DB;

namespace MideZo.Model
{
    public class PromocaoES1b : BaseModel
    {
        public long ProdutoCodigo { get; set; }
        public long PromocaoCodigo { get; set; }
        public int EmpresaCodigo { get; set; }
        public DateTime InicioVigencia { get; set; }
        public DateTime FimVigencia { get; set; }
        public decimal PrecoProduto { get; set; }
        public decimal ValorDesconto { get; set; }
        public DateTime DataCadastro { get; set; }
        public long IdPromocaoScanntech { get; set; }
        public int QtdeMaximaPorCupom { get; set; }

        public PromocaoES1b()
        {
            NomeTabela = "es1b";
            NomeCampoId = "es1_num";
        }

        /// <summary>
        /// Condition items with a quantity of exactly 1 are left out, and the products of the rest
        /// are flattened into one sequence. Each product is resolved by barcode; unknown barcodes,
        /// products already seen in this call and products already stored for this external
        /// promotion are skipped. Every new row gets the promotion's Preco, or 0 when none is sent,
        /// and vigency strings are parsed with Convert.ToDateTime, which throws on an unreadable
        /// date. The calling instance's own fields are not used.
        /// </summary>
        public void GravarPromocoesScanntech(ScanntechPromocao promocao)
        {
            List<long> tempCodes = new List<long>();
            var detalhes = promocao.Detalhes;
            var itensCondicao = promocao.Detalhes.Condicoes.items.Where(item => item.Quantidade != 1).SelectMany(item => item.Produtos);

            foreach (ScanntechPromocaoProduto item in itensCondicao)
            {
                var produtoFound = Produto.LocalizarPorCodigoBarra(item.CodigoBarra);

                if (produtoFound == null) continue;

                var promocaoProdutoExistente = PromocaoProdutoExistente(promocao.EmpresaCodigo, promocao.IdPromocao, produtoFound.Codigo);

                if (!tempCodes.Contains(produtoFound.Codigo) && !promocaoProdutoExistente)
                {
                    tempCodes.Add(produtoFound.Codigo);

                    var novaPromocao = new PromocaoES1b
                    {
                        ProdutoCodigo = produtoFound.Codigo,
                        EmpresaCodigo = promocao.EmpresaCodigo,
                        InicioVigencia = Convert.ToDateTime(promocao.InicioVigencia),
                        FimVigencia = Convert.ToDateTime(promocao.FimVigencia),
                        PrecoProduto = detalhes.Preco ?? 0,
                        DataCadastro = DateTime.Now,
                        IdPromocaoScanntech = promocao.IdPromocao,
                        QtdeMaximaPorCupom = promocao.LimitePorCupom
                    };

                    novaPromocao.Gravar();
                }
            }
        }

        /// <summary>
        /// Rebuilds the field list on each call and draws a new es1_num from Util.ProximoCodigo, so
        /// each call inserts a separate row. The result is whether the base Id is positive.
        /// </summary>
        public bool Gravar()
        {
            campos.Clear();

            campos.Add(new Campo("es1_cod", ProdutoCodigo, TipoDadoCampo.Inteiro));
            campos.Add(new Campo("es1_empresa", EmpresaCodigo, TipoDadoCampo.Inteiro));
            campos.Add(new Campo("es1_dtini", InicioVigencia, TipoDadoCampo.Data));
            campos.Add(new Campo("es1_dtfim", FimVigencia, TipoDadoCampo.Data));
            campos.Add(new Campo("es1_valor", PrecoProduto, TipoDadoCampo.Decimal));
            campos.Add(new Campo("dtcad", DataCadastro, TipoDadoCampo.Data));
            campos.Add(new Campo("id_promocao_scanntech", IdPromocaoScanntech, TipoDadoCampo.Inteiro));
            campos.Add(new Campo("es1b_qtde_max", QtdeMaximaPorCupom, TipoDadoCampo.Inteiro));

            PromocaoCodigo = Util.ProximoCodigo(NomeTabela, NomeCampoId);
            campos.Add(new Campo("es1_num", PromocaoCodigo, TipoDadoCampo.Inteiro));

            base.Salvar(this);

            return this.Id > 0;
        }

        /// <summary>
        /// Marks every es1b row of this external promotion and company inactive.
        /// </summary>
        public static void Cancelar(ScanntechPromocao promocao)
        {
            BaseModel.ExecutaQuery("update es1b set es1_ativo = 0" +
                $" where id_promocao_scanntech = {promocao.IdPromocao} and es1_empresa = {promocao.EmpresaCodigo}");
        }

        /// <summary>
        /// Returns 0 when no row has this es1_num or its external id is null. Only the first row is
        /// read, and the value is read as a 32-bit integer.
        /// </summary>
        public static long RecuperaCodigoScanntech(long codPromoSg)
        {
            try
            {
                var query = $"select id_promocao_scanntech from es1b where es1_num = {codPromoSg} ";

                using (IDbConnection conBanco = EvneNex.DB.DBHelper.ConexaoBD(EvneNex.DB.BancoConexao.velrivel))
                {
                    using (IDataReader drBanco = EvneNex.DB.DBHelper.RecuperaReader(query, conBanco))
                    {
                        if (drBanco.Read() && !drBanco.IsDBNull(drBanco.GetOrdinal("id_promocao_scanntech")))
                        {
                            return drBanco.GetInt32(drBanco.GetOrdinal("id_promocao_scanntech"));
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod(), null);
                throw;
            }

            return 0;
        }

        /// <summary>
        /// Finds an es1b row for this company, product and external promotion. When one exists it
        /// is reactivated if inactive and true is returned, which makes the caller skip the product
        /// instead of inserting it again.
        /// </summary>
        private bool PromocaoProdutoExistente(int codigoEmpresa, long codigoPromocaoScanntech, long codigoProduto)
        {
            try
            {
                var query = $"select es1_num from es1b where es1_empresa = {codigoEmpresa}";

                query += $" and es1_cod = {codigoProduto} and id_promocao_scanntech = {codigoPromocaoScanntech} ";

                using (IDbConnection conBanco = EvneNex.DB.DBHelper.ConexaoBD(EvneNex.DB.BancoConexao.velrivel))
                {
                    using (IDataReader drBanco = EvneNex.DB.DBHelper.RecuperaReader(query, conBanco))
                    {
                        if (drBanco.Read())
                        {

                            query = $"update es1b set es1_ativo = 1 where es1_cod = {codigoProduto} and id_promocao_scanntech = {codigoPromocaoScanntech}";
                            query += $" and es1_ativo = 0 and es1_empresa = {codigoEmpresa} and es1_num = {drBanco.GetInt64(drBanco.GetOrdinal("es1_num"))}";
                            BaseModel.ExecutaQuery(query);

                            return true;
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod(), null);
                throw;
            }

            return false;
        }


    }
}
