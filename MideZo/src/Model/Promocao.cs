/*
 * Turns an external promotion record into a local promotion header plus item rows and writes them
 * to the promocao and promocao_itens tables. The constructor maps the external type name to a
 * numeric Tipo and copies dates, limits and quantities. It then checks whether the promotion
 * already exists, reactivating it if so, and builds the item list. Gravar later saves the header
 * only for a new promotion with items, and writes each item under a freshly drawn code. Static
 * helpers deactivate a promotion by external id and look up the external id of a local code.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using System.Runtime.CompilerServices;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using EvneNex.DB;
using MideZo.Model.Scanntech;

namespace MideZo.Model
{
    public class Promocao : BaseModel
    {
        public long Codigo { get; set; }
        public int EmpresaCodigo { get; set; }
        public DateTime DataCadastro { get; set; }
        public string Descricao { get; set; }
        public DateTimeOffset InicioVigencia { get; set; }
        public DateTimeOffset FimVigencia { get; set; }
        public int Tipo { get; set; }
        public List<PromocaoItem> Itens { get; set; }
        public long IdPromocaoScanntech { get; set; }
        /// <summary>
        /// Set by the constructor from PromocaoExistente; when true, Gravar skips the header insert
        /// and its audit entry.
        /// </summary>
        public bool JaPossuiScanntech { get; set; }
        public string NomePromocaoScanntech { get; set; }
        public int LimitePorCupom { get; set; }
        /// <summary>
        /// QuantidadeCondicao is the quantity of the first condition item and QtdePagar the
        /// quantity to pay. Both stay 0 when no condition items arrive, and together they decide
        /// the take-N-pay-M branch in Gravar and in ConstroiValores.
        /// </summary>
        public decimal QuantidadeCondicao { get; set; }
        public decimal QtdePagar { get; set; }

        public Promocao()
        {
            NomeTabela = "promocao";
            NomeCampoId = "codigo";
        }

        /// <summary>
        /// Order matters: QuantidadeCondicao and QtdePagar are filled before
        /// MontaListaPromocaoItens runs, because ConstroiValores reads them for the take-N-pay-M
        /// case. Vigency strings go through DateTimeOffset.Parse, so an unparsable date throws here
        /// before any database lookup.
        /// </summary>
        public Promocao(ScanntechPromocao scanntechPromocao) : this()
        {
            EmpresaCodigo = scanntechPromocao.EmpresaCodigo;
            DataCadastro = DateTime.Now;
            // Apostrophes are stripped before Util.ObrigaAlfa is applied; a null Descricao throws
            // at Replace.
            Descricao = Util.ObrigaAlfa(scanntechPromocao.Descricao.Replace("'", ""));
            InicioVigencia = DateTimeOffset.Parse(scanntechPromocao.InicioVigencia);
            FimVigencia = DateTimeOffset.Parse(scanntechPromocao.FimVigencia);
            IdPromocaoScanntech = scanntechPromocao.IdPromocao;
            LimitePorCupom = scanntechPromocao.LimitePorCupom;
            if (scanntechPromocao.Detalhes?.Condicoes?.items != null && scanntechPromocao.Detalhes.Condicoes.items.Count > 0)
            {
                QuantidadeCondicao = scanntechPromocao.Detalhes.Condicoes.items[0].Quantidade;
                QtdePagar = scanntechPromocao.Detalhes.QtdePagar.GetValueOrDefault();
            }
            // Only PRECIO_FIJO is renamed, to PRECO_FIXO; every other external type name is stored
            // as received.
            NomePromocaoScanntech = scanntechPromocao.Tipo == "PRECIO_FIJO" ? "PRECO_FIXO" : scanntechPromocao.Tipo;

            // Type names map to numeric Tipo codes. The two ADICIONAL types give 0, LLEVA_PAGA and
            // DESCUENTO_FIJO give 1, PRECIO_FIJO gives 4, DESCUENTO_VARIABLE gives 6, and any
            // other name gives -1. An unknown name also yields an empty item list, so Gravar saves
            // no header for it.
            switch (scanntechPromocao.Tipo)
            {
                case "ADICIONAL_REGALO":
                case "ADICIONAL_DESCUENTO":
                    Tipo = 0;
                    break;
                case "LLEVA_PAGA":
                case "DESCUENTO_FIJO":
                    Tipo = 1;
                    break;
                case "PRECIO_FIJO":
                    Tipo = 4;
                    break;
                case "DESCUENTO_VARIABLE":
                    Tipo = 6;
                    break;
                default:
                    Tipo = -1;
                    break;
            }

            // Has a side effect: if a matching promotion with items is found, it is set back to
            // active before the flag is returned.
            JaPossuiScanntech = PromocaoExistente(EmpresaCodigo, IdPromocaoScanntech);
            Itens = MontaListaPromocaoItens(scanntechPromocao);
        }

        /// <summary>
        /// Rebuilds the field list from scratch on each call, so repeated calls don't accumulate
        /// fields. A new code is drawn from Util.ProximoCodigo on every call, whether or not the
        /// header is inserted.
        /// </summary>
        public bool Gravar()
        {
            campos.Clear();

            campos.Add(new Campo("empresa", EmpresaCodigo, TipoDadoCampo.Inteiro));
            campos.Add(new Campo("data", DataCadastro, TipoDadoCampo.Data));

            if (string.IsNullOrEmpty(Descricao))
            {
                campos.Add(new Campo("descricao", string.Empty));
            }
            else
            {
                // The description is cut to 255 characters before special characters are handled:
                // a 300-character text keeps its first 255.
                campos.Add(new Campo("descricao", LinearMonitorCommons.DB.DBHelper.TrataCaracteresEspeciaisBD(Descricao.Substring(0, (Descricao.Length > 255) ? 255 : Descricao.Length))));
            }

            campos.Add(new Campo("data_inicio", InicioVigencia, TipoDadoCampo.Data));
            campos.Add(new Campo("data_final", FimVigencia, TipoDadoCampo.Data));

            // A gap of at least 2 between the quantity to take and the quantity to pay forces tipo
            // 4 with scanntech_tipo "0". Take 3 pay 1 gives 3 - 1 = 2, so tipo 4; take 3 pay 2
            // gives 1, so the mapped Tipo is kept. With QtdePagar 0 (none sent) the mapped Tipo is
            // kept too, as the items take that type's values.
            if (this.QuantidadeCondicao - this.QtdePagar >= 2 && this.QtdePagar != 0)
            {
                campos.Add(new Campo("tipo", 4, TipoDadoCampo.Inteiro));
                campos.Add(new Campo("scanntech_tipo", "0"));
            }
            else
            {
                campos.Add(new Campo("tipo", Tipo, TipoDadoCampo.Inteiro));
                campos.Add(new Campo("scanntech_tipo", NomePromocaoScanntech));
            }

            campos.Add(new Campo("qtde_max", LimitePorCupom));
            campos.Add(new Campo("id_promocao_scanntech", IdPromocaoScanntech, TipoDadoCampo.Inteiro));

            Codigo = Util.ProximoCodigo(NomeTabela, NomeCampoId);
            campos.Add(new Campo("codigo", Codigo, TipoDadoCampo.Inteiro));

            // The header and its audit entry are written only when at least one item was built and
            // the promotion did not already exist.
            if (Itens.Count > 0 && !JaPossuiScanntech)
            {
                base.Salvar(this);
                BaseModel.Auditoria("Promoção Scanntech", "Inclusão", "Promocao Codigo:" + Codigo + " - Id Scanntech: " + IdPromocaoScanntech, "", EmpresaCodigo);
            }

            // Each item is stamped with this header's code before it is written.
            foreach (var item in Itens)
            {
                item.PromocaoCodigo = Codigo;
                item.Gravar();
            }

            return this.Id > 0;

        }

        /// <summary>
        /// Deactivates the promocao row and the promocao_formasPagto rows matching the external id
        /// and company; item rows are left as they are.
        /// </summary>
        public static void Cancelar(ScanntechPromocao promocao)
        {
            BaseModel.ExecutaQuery("update promocao set ativo = 0" +
                $" where id_promocao_scanntech = {promocao.IdPromocao} and empresa = {promocao.EmpresaCodigo}");

            BaseModel.ExecutaQuery("update promocao_formasPagto set ativo = 0" +
                $" where id_promocao_scanntech = {promocao.IdPromocao} and empresa = {promocao.EmpresaCodigo}");
        }

        /// <summary>
        /// Returns the external id stored for a local promotion code in a company, or 0 when no row
        /// has an id above zero. Only the first row is read.
        /// </summary>
        public static long RecuperaCodigoScanntech(int codEmpresa, long codPromocaoSg)
        {
            try
            {
                var query = $"select p.id_promocao_scanntech from promocao as p ";
                query += $"where id_promocao_scanntech > 0 and p.empresa = {codEmpresa} and p.codigo = {codPromocaoSg} ";

                using (IDbConnection conBanco = EvneNex.DB.DBHelper.ConexaoBD(EvneNex.DB.BancoConexao.velrivel))
                {
                    using (IDataReader drBanco = EvneNex.DB.DBHelper.RecuperaReader(query, conBanco))
                    {
                        if (drBanco.Read())
                        {
                            return Convert.ToInt64(EvneNex.DB.DBHelper.RecuperaCampoReader(drBanco, "id_promocao_scanntech"));
                        }
                    }
                }

            }
            catch
            {
                throw;
            }

            return 0;
        }

        /// <summary>
        /// Chooses which external lists become items and with which Premio marker. ADICIONAL types
        /// take conditions as "1" and benefits as "0"; the other four known types take only
        /// conditions, as "2". Detalhes and the chosen lists are not null-checked here, so a
        /// missing one throws for a known type, while an unknown type gives an empty list.
        /// </summary>
        private List<PromocaoItem> MontaListaPromocaoItens(ScanntechPromocao scanntechPromocao)
        {
            var itens = new List<PromocaoItem>();

            switch (scanntechPromocao.Tipo)
            {
                case "ADICIONAL_REGALO":
                case "ADICIONAL_DESCUENTO":
                    BuildPromocaoItens(itens, scanntechPromocao.Detalhes.Condicoes.items, scanntechPromocao, "1");
                    BuildPromocaoItens(itens, scanntechPromocao.Detalhes.Beneficios.items, scanntechPromocao, "0");
                    break;
                case "LLEVA_PAGA":
                case "DESCUENTO_VARIABLE":
                    BuildPromocaoItens(itens, scanntechPromocao.Detalhes.Condicoes.items, scanntechPromocao, "2");
                    break;
                case "PRECIO_FIJO":
                case "DESCUENTO_FIJO":
                    BuildPromocaoItens(itens, scanntechPromocao.Detalhes.Condicoes.items, scanntechPromocao, "2");
                    break;
                default:
                    break;
            }

            return itens;
        }

        /// <summary>
        /// Walks every product of every external item and resolves it by barcode, skipping products
        /// with no local match. listaProdutoCodigo deduplicates only within one call, so the same
        /// product can appear once among conditions and once among benefits.
        /// </summary>
        private void BuildPromocaoItens(List<PromocaoItem> itens, List<ScanntechPromocaoItem> scanntechItems, ScanntechPromocao scanntechPromocao, string tipoProduto)
        {
            var listaProdutoCodigo = new List<long>();
            foreach (var scanntechItem in scanntechItems)
            {
                foreach (ScanntechPromocaoProduto produto in scanntechItem.Produtos)
                {
                    var produtoFound = Produto.LocalizarPorCodigoBarra(produto.CodigoBarra);

                    if (produtoFound == null) continue;

                    // A product already linked to this external promotion in the database is
                    // skipped, so a re-sent promotion does not add the same item again.
                    var promocaoProdutoExistente = PromocaoProdutoExistente(scanntechPromocao.EmpresaCodigo, scanntechPromocao.IdPromocao, produtoFound.Codigo);

                    if (!listaProdutoCodigo.Contains(produtoFound.Codigo) && !promocaoProdutoExistente)
                    {
                        listaProdutoCodigo.Add(produtoFound.Codigo);

                        var promocaoItem = new PromocaoItem
                        {
                            Premio = tipoProduto,
                            EmpresaCodigo = scanntechPromocao.EmpresaCodigo,
                            ProdutoCodigo = produtoFound.Codigo,
                            CodigoBarra = produto.CodigoBarra,
                            ValorCombo = 0.0m,
                            Controle = "1"
                        };

                        // The per-coupon limit is set here for every item; only the LLEVA_PAGA
                        // branch of ConstroiValores sets it again, to the same value.
                        promocaoItem.QtdeMaximaPorCupom = scanntechPromocao.LimitePorCupom;

                        ConstroiValores(promocaoItem, scanntechItem, scanntechPromocao, tipoProduto);
                        itens.Add(promocaoItem);
                    }

                }
            }

        }

        /// <summary>
        /// Fills Quantidade, Valor, Desconto and DescontoTipo from the Premio marker and the
        /// external type. Condition items ("1") get value 0, the item quantity, and DescontoTipo 1
        /// when a discount is sent. Benefit items ("0") get value 0 plus the discount for
        /// ADICIONAL_DESCUENTO, and 0.01 otherwise.
        /// </summary>
        private void ConstroiValores(PromocaoItem promocaoItem, ScanntechPromocaoItem item, ScanntechPromocao scanntechPromocao, string tipoProduto)
        {
            switch (tipoProduto)
            {
                case "1":
                    promocaoItem.Valor = 0;
                    promocaoItem.Quantidade = item.Quantidade;
                    if (scanntechPromocao.Detalhes.Desconto != null)
                    {
                        promocaoItem.Desconto = scanntechPromocao.Detalhes.Desconto.Value;
                        promocaoItem.DescontoTipo = 1;
                    }
                    break;
                case "0":
                    if (scanntechPromocao.Tipo == "ADICIONAL_DESCUENTO")
                    {
                        promocaoItem.Valor = 0;
                        if (scanntechPromocao.Detalhes.Desconto != null)
                        {
                            promocaoItem.Desconto = scanntechPromocao.Detalhes.Desconto.Value;
                            promocaoItem.DescontoTipo = 1;
                        }
                    }
                    else
                    {
                        promocaoItem.Valor = 0.01m;
                    }


                    promocaoItem.Quantidade = item.Quantidade;
                    break;
                case "2":
                    // The starting quantity is one less than the external quantity.
                    // DESCUENTO_VARIABLE, PRECIO_FIJO and the wide-gap LLEVA_PAGA case overwrite
                    // it, while DESCUENTO_FIJO and the remaining LLEVA_PAGA case keep it. Example:
                    // LLEVA_PAGA take 3 pay 2 has a gap of 1, so it ends with quantity 2 and value
                    // 0.01.
                    promocaoItem.Quantidade = (item.Quantidade - 1);
                    if (scanntechPromocao.Tipo == "DESCUENTO_VARIABLE")
                    {
                        promocaoItem.Valor = 0;
                        promocaoItem.Quantidade = item.Quantidade;
                        promocaoItem.Desconto = (scanntechPromocao.Detalhes.Desconto ?? 0);
                        promocaoItem.DescontoTipo = 1;
                    }
                    else if (scanntechPromocao.Tipo == "PRECIO_FIJO")
                    {
                        promocaoItem.Quantidade = item.Quantidade;
                        if (scanntechPromocao.Detalhes.Preco != null && (item.Quantidade > 0))
                        {
                            // The fixed price is spread per unit: price 10 for 4 units gives a
                            // Valor of 2.5. With no price or a zero quantity, Valor stays at its
                            // default of 0.
                            promocaoItem.Valor = scanntechPromocao.Detalhes.Preco.Value / item.Quantidade;
                        }
                    }
                    else if (scanntechPromocao.Tipo == "DESCUENTO_FIJO")
                    {
                        promocaoItem.Valor = 0;
                        promocaoItem.Desconto = (scanntechPromocao.Detalhes.Desconto ?? 0);
                        promocaoItem.DescontoTipo = 2;
                    }
                    else if (scanntechPromocao.Tipo == "LLEVA_PAGA" && (QuantidadeCondicao - QtdePagar >= 2 && QtdePagar != 0))
                    {
                        promocaoItem.Valor = Produto.RecuperarPrecoVenda(promocaoItem.ProdutoCodigo, promocaoItem.EmpresaCodigo);
                        promocaoItem.Quantidade = item.Quantidade;
                        promocaoItem.Valor = promocaoItem.Valor * (scanntechPromocao.Detalhes.QtdePagar ?? 0) / item.Quantidade;
                        promocaoItem.ValorCombo = 0;
                        promocaoItem.Desconto = (scanntechPromocao.Detalhes.Desconto ?? 0);
                        promocaoItem.DescontoTipo = 1;
                        promocaoItem.QtdeMaximaPorCupom = scanntechPromocao.LimitePorCupom;
                    }
                    else
                    {
                        promocaoItem.Valor = 0.01m;
                    }

                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Computes quantity times the product's sale price, less a percentage: quantity 2 at 10
        /// with desconto 15 gives 20 - 3 = 17. Returns 0 when the product is not found.
        /// </summary>
        private decimal PrecoPromocao(long codigo, decimal quantidade, decimal desconto, int empresaCodigo)
        {
            decimal precoPromocao = new decimal();

            Produto produto = Produto.LocalizarPorCodigo(codigo, empresaCodigo);

            if (produto == null)
            {
                return precoPromocao;
            }

            decimal precoVenda = quantidade * produto.PrecoVenda;

            precoPromocao = precoVenda - (precoVenda * (desconto / 100));

            return precoPromocao;
        }

        /// <summary>
        /// Looks for a promotion with this external id and company that has at least one item row.
        /// When one is found, the first match is reactivated if inactive and true is returned; a
        /// query error is logged and rethrown.
        /// </summary>
        private bool PromocaoExistente(int codigoEmpresa, long codigoPromocaoScanntech)
        {
            try
            {
                var query = "select p.codigo from promocao p inner join promocao_itens i on i.codigo = p.codigo and  i.empresa = p.empresa";

                query += $" where p.empresa = {codigoEmpresa} and p.id_promocao_scanntech = {codigoPromocaoScanntech} ";

                using (IDbConnection conBanco = EvneNex.DB.DBHelper.ConexaoBD(EvneNex.DB.BancoConexao.velrivel))
                {
                    using (IDataReader drBanco = EvneNex.DB.DBHelper.RecuperaReader(query, conBanco))
                    {
                        if (drBanco.Read())
                        {
                            query = $"update promocao set ativo = 1 where id_promocao_scanntech = {codigoPromocaoScanntech}";
                            query += $" and ativo = 0 and empresa = {codigoEmpresa} and codigo = {drBanco.GetInt64(drBanco.GetOrdinal("codigo"))}";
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

        /// <summary>
        /// True when any item of a promotion with this external id and company already holds the
        /// product; unlike PromocaoExistente, it changes nothing.
        /// </summary>
        private static bool PromocaoProdutoExistente(int codigoEmpresa, long codigoPromocaoScanntech, long codigoProduto)
        {
            try
            {
                var query = "select p.codigo from promocao p inner join promocao_itens i on i.codigo = p.codigo and  i.empresa = p.empresa";

                query += $" where p.empresa = {codigoEmpresa}";
                query += $" and i.es1_cod = {codigoProduto} and p.id_promocao_scanntech = {codigoPromocaoScanntech} ";

                using (IDbConnection conBanco = EvneNex.DB.DBHelper.ConexaoBD(EvneNex.DB.BancoConexao.velrivel))
                {
                    using (IDataReader drBanco = EvneNex.DB.DBHelper.RecuperaReader(query, conBanco))
                    {
                        return drBanco.Read();
                    }
                }

            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod(), null);
                throw;
            }
        }
    }
}
