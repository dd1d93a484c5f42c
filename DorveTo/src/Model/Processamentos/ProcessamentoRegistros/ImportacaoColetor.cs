/*
 * Gathers the sale items of given receipts into a scratch table owned by one instance, then merges
 * them by product and barcode into coletor_produto. The constructor creates that scratch table and
 * a grouped twin, both copying the structure of coletor_produto, and finds or creates the
 * st_motivocoleta row whose id is stamped on every inserted item. Callers run InserirDadosVenda
 * once per receipt, then ProcessarItensTabelaColetor, then Dispose, which drops both tables. Each
 * InserirDadosVenda call also records its outcome through DadosProcessamento.Inserir.
 */
using TaltaBex;
using System;
using System.Data;
using EvneNex.DB;
using EvneNex.DTO.Processamentos.ProcessamentoRegistros;
using EvneNex.Model;

namespace DorveTo.Model.Processamentos.ProcessamentoRegistros
{
    public class ImportacaoColetor : IDisposable
    {
        /// <summary>
        /// Names the columns on both sides of the final copy, so the copy matches them by name and
        /// any other column of coletor_produto, such as id, takes its default.
        /// </summary>
        private const string _nomeColunasColetorProduto = "codigo, codBarra, Quantidade, valor, Usuario, DataDigitacao, Filial, Importado, motivocoleta_id, es1_cod";

        private long _quantidadeRegistros;
        /// <summary>
        /// Id of the st_motivocoleta row, set once in the constructor and written into every row
        /// inserted into the scratch table.
        /// </summary>
        private int _codMotivoColeta;
        private string _tabColetorProdutoTemp = "";
        /// <summary>
        /// The grouped table's name is built from the scratch table's name, so Dispose can drop
        /// both using only these two fields.
        /// </summary>
        private string _tabColetorProdutoTempAgrupado = "";

        /// <summary>
        /// The constructor does database work, creating two tables per instance, so each instance
        /// needs a matching Dispose call to remove them.
        /// </summary>
        public ImportacaoColetor()
        {
            CarregarTabelaColetor();
        }

        /// <summary>
        /// Carrega as variáveis e tabelas locais
        /// </summary>
        private void CarregarTabelaColetor()
        {
            ProcessamentosNFCe pNFCe = new ProcessamentosNFCe();
            _tabColetorProdutoTemp = pNFCe.TabelaTemporaria("coletorproduto_temp");
            _tabColetorProdutoTempAgrupado = _tabColetorProdutoTemp + "_agrupado";

            // The drop runs before the create, so a table of the same name left by an earlier run
            // is replaced and the new run starts empty.
            BaseModel.ExecutaQuery($"drop table if exists {_tabColetorProdutoTemp}");
            BaseModel.ExecutaQuery($"create table if not exists {_tabColetorProdutoTemp} like coletor_produto");

            BaseModel.ExecutaQuery($"drop table if exists {_tabColetorProdutoTempAgrupado}");
            // Copies the scratch table's structure, which is the structure of coletor_produto, so
            // grouped rows can be copied back by column name.
            BaseModel.ExecutaQuery($"create table if not exists {_tabColetorProdutoTempAgrupado} like {_tabColetorProdutoTemp}");

            // The check below treats 0 as not found. In that case the row is inserted once and
            // read back, which gives its generated tab_cod.
            _codMotivoColeta = Convert.ToInt32(DBHelper.LerNome("st_motivocoleta", $"tab_desc = 'IMPORTACAO ITENS WS'", "tab_cod", "N"));

            if (_codMotivoColeta == 0)
            {
                BaseModel.ExecutaQuery("insert into st_motivocoleta(tab_desc,tab_exibegiro) values('IMPORTACAO ITENS WS',0)");
                _codMotivoColeta = Convert.ToInt32(DBHelper.LerNome("st_motivocoleta", $"tab_desc = 'IMPORTACAO ITENS WS'", "tab_cod", "N"));
            }
        }

        /// <summary>
        /// Insere os itens da RV na tabela temporária
        /// </summary>
        public bool InserirDadosVenda(DadosImportacaoColetorDto dados, long codColeta, ref long quantidadeRegistros)
        {
            try
            {
                string Csql = "";
                // The receipt key is compared as text: with Caixa 5 and RV 1234 the filter holds
                // caixa = '005' and cupom = '001234', along with the date in yyyy-MM-dd form.
                string where = "data = '" + dados.Data.ToString("yyyy-MM-dd") + "' ";
                where += "and caixa = '" + Convert.ToInt32(dados.Caixa).ToString("000") + "' ";
                where += "and cupom = '" + Convert.ToInt64(dados.RV).ToString("000000") + "' ";
                where += "and tipo = 1";

                // Sales live in one table per store and month: Loja 7 gives log007venda followed
                // by the two-digit month and the two-digit year of dados.Data.
                string NomeTabela = "log" + Convert.ToInt32(dados.Loja).ToString("000") + "venda";
                NomeTabela += dados.Data.ToString("MMyy");

                DataTable dtItens = BaseModel.ExecutaQueryDT($"select data,caixa,cupom, item, codbusca, codprod, quant, (total - desconto) as total from {NomeTabela} where {where}");

                // If a receipt has no matching items, nothing is inserted or recorded, and the
                // method still returns true.
                if (dtItens != null && dtItens.Rows.Count > 0)
                {
                    Csql = "";
                    // On failure Csql comes back holding the error text, which becomes the message
                    // of the record written with 2 instead of 1.
                    if (InserirItensLogVenda(codColeta, dados.Loja, dtItens, ref Csql))
                    {
                        DadosProcessamento.Inserir(
                                        1
                                       , Convert.ToInt32(dados.Loja)
                                       , Convert.ToInt32(dados.Caixa)
                                       , 0
                                       , dados.Data
                                       , 0
                                       , dados.RV.ToString()
                                       , 0
                                       , "Itens inseridos na tabela de coleta"
                                       , EvneNex.Model.TipoExecProcessamento.ColetorDados
                                       , 0
                                       , EvneNex.Model.tipoManutencaoRegistros.importaColetor
                                       , ref quantidadeRegistros
                                       , dados.ValorTotal
                                       , codColeta
                                       , "0"
                                       , "");
                    }
                    else
                    {
                        DadosProcessamento.Inserir(
                                        2
                                       , Convert.ToInt32(dados.Loja)
                                       , Convert.ToInt32(dados.Caixa)
                                       , 0
                                       , dados.Data
                                       , 0
                                       , dados.RV.ToString()
                                       , 0
                                       , Csql
                                       , EvneNex.Model.TipoExecProcessamento.ColetorDados
                                       , 0
                                       , EvneNex.Model.tipoManutencaoRegistros.importaColetor
                                       , ref quantidadeRegistros
                                       , dados.ValorTotal
                                       , codColeta
                                       , "0"
                                       , "");
                    }
                }

                // Returns true even when item insertion failed. That outcome shows only in the
                // record written above.
                return true;
            }
            catch (System.Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Insere os itens na tabela temporária
        /// </summary>
        private bool InserirItensLogVenda(long codColeta, int _filial, DataTable _dt, ref string _retorno)
        {
            // Declared outside the try so the catch can log the last statement that was built.
            string Csql = "";
            try
            {
                double ExisteItem;
                foreach (DataRow row in _dt.Rows)
                {
                    int item = Convert.ToInt32(row["item"]);
                    decimal quantItem = Convert.ToDecimal(row["quant"]);
                    // Unit price is the net line total divided by the quantity, so a total of
                    // 10.00 for a quantity of 4 gives 2.50. A zero quantity keeps the whole total
                    // as the price and avoids division by zero.
                    decimal valorUnitario = quantItem != 0 ? Convert.ToDecimal(row["total"]) / quantItem : Convert.ToDecimal(row["total"]);
                    // An existing row must match store, product, barcode and unit price, so the
                    // same product sold at two prices gets two rows. The check below treats a
                    // result of 0 as no match.
                    ExisteItem = Convert.ToDouble(DBHelper.LerNome(_tabColetorProdutoTemp, "filial = " + _filial.ToString() + " and es1_cod = " + Convert.ToDouble(row["codprod"]).ToString() + " and CodBarra = '" + EscaparSql(row["codbusca"].ToString()) + "' and Valor = " + EvneNex.Util.FormataDecimalMysql(valorUnitario), "id", "N"));

                    if (ExisteItem == 0)
                    {
                        // A new row takes codColeta as Codigo, user 1, Importado 0 and the current
                        // time as its entry date.
                        Csql = "insert into " + _tabColetorProdutoTemp + "(Codigo,CodBarra,Quantidade,Valor,Usuario,";
                        Csql += "DataDigitacao,Filial,Importado,motivocoleta_id,es1_cod) values(";
                        Csql += codColeta.ToString() + ",'" + EscaparSql(row["codbusca"].ToString()) + "'," + EvneNex.Util.FormataDecimalMysql(Convert.ToDecimal(row["quant"])) + ",";
                        Csql += EvneNex.Util.FormataDecimalMysql(valorUnitario) + ",1,'" + EvneNex.Util.FormataData(DateTime.Now, 2) + "',";
                        Csql += _filial.ToString() + ",0," + _codMotivoColeta.ToString() + "," + Convert.ToDouble(row["codprod"]).ToString() + ")";
                    }
                    else
                    {
                        // On a match only the quantity grows. The stored unit price stays the same
                        // because it already equals this item's price.
                        Csql = "update " + _tabColetorProdutoTemp + " set quantidade = quantidade + " + EvneNex.Util.FormataDecimalMysql(Convert.ToDecimal(row["quant"])) + " ";
                        Csql += "where id = " + ExisteItem.ToString();
                    }

                    EvneNex.Util.CriarLog($"Inserindo/Atualizando na tabela temporária Coleta de item RV: {Convert.ToInt64(row["cupom"]).ToString()} / item número {Convert.ToInt64(row["item"]).ToString()} / codprod {Convert.ToDouble(row["codprod"]).ToString()} / csql: {Csql}"
                        , "ImportacaoColetor", "InserirItens", false, false, false);

                    // Statements run one row at a time. If a later row fails, the earlier rows
                    // stay applied and the method returns false.
                    BaseModel.ExecutaQuery(Csql);
                }

                return true;
            }
            catch (Exception ex)
            {
                // _retorno is set only here, so on success the caller's string stays as it was
                // passed in.
                _retorno = $"Erro: {ex.Message}";
                EvneNex.Util.CriarLog("Erro: " + _retorno + " / " + ex.StackTrace + " / csql: " + Csql, "ImportacaoColetor",
                               "InserirItens", false, true);

                return false;
            }
        }

        private static string EscaparSql(string valor)
        {
            // Doubles backslashes and single quotes so the value can sit inside a quoted SQL
            // literal. For example, a'b\ becomes a''b\\, and null becomes an empty string.
            return (valor ?? "").Replace("\\", "\\\\").Replace("'", "''");
        }

        /// <summary>
        /// Processa os registros da tabela temporária
        /// </summary>
        public void ProcessarItensTabelaColetor()
        {
            // Groups by product and barcode across stores and prices. Each line total is rounded
            // before summing: 3 × 2.50 and 1 × 2.70 give quantity 4 and value 10.20. Columns
            // outside the grouping come from one row of each group, and the trailing null fills
            // the last column.
            BaseModel.ExecutaQuery($"insert into {_tabColetorProdutoTempAgrupado} select codigo, codbarra, sum(quantidade) as quantidade, sum(round(quantidade * valor, 2)) as valor, usuario, datadigitacao, filial, importado, motivocoleta_id, es1_cod, null from {_tabColetorProdutoTemp} group by es1_cod, codbarra");

            // Turns each summed total back into an average unit price, so 10.20 / 4 gives 2.55. In
            // MySQL a group whose quantity sums to zero gets NULL here.
            BaseModel.ExecutaQuery($"update {_tabColetorProdutoTempAgrupado} set valor = valor / quantidade");
            // Copies the grouped rows into the real table. Nothing here clears the grouped table
            // before or after the copy.
            BaseModel.ExecutaQuery($"insert into coletor_produto({_nomeColunasColetorProduto}) (select {_nomeColunasColetorProduto} from {_tabColetorProdutoTempAgrupado})");
        }

        /// <summary>
        /// Destrutor
        /// </summary>
        public void Dispose()
        {
            // Both tables are dropped only when this method is called, either directly or through
            // a using block.
            BaseModel.ExecutaQuery($"drop table if exists {_tabColetorProdutoTemp}");
            BaseModel.ExecutaQuery($"drop table if exists {_tabColetorProdutoTempAgrupado}");
        }
    }
}
