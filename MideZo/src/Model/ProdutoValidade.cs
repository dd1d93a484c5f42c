/*
 * Keeps per-company stock lots with expiry dates in es1v in line with stock movements.
 * AtualizarEstoqueLotes asks ProcessarMovimentacao for a temporary table of net movement
 * quantities since the last daily close. It sums that table per product and company for products
 * that still have open lots and passes each total to ProcessarEstoque. ProcessarEstoque loads the
 * earliest-expiring open lot through RecuperaListaDadoQuery, adjusts or closes it, audits the
 * change and saves it with Gravar. It repeats until the quantity is used up or no open lot
 * remains, and the temporary table is dropped at the end.
 */
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using static LinearMonitorCommons.DB.DBHelper;

namespace MideZo.Model
{
    public class ProdutoValidade : BaseModel
    {
        public int IdProduto { get; set; }
        public string DescricaoProduto { get; set; }
        public int IdEmpresa { get; set; }
        public decimal Quantidade { get; set; }
        public DateTime DataValidade { get; set; }
        public bool Fechado { get; set; }

        public ProdutoValidade()
        {
            NomeTabela = "es1v";
            // es1v_id is not generated by the database; Gravar sends the current Id as the key.
            IdAutoIncrement = false;
            NomeCampoId = "es1v_id";
        }

        public bool Gravar()
        {
            campos.Clear();
            campos.Add(new Campo("es1v_id", Id, "Integer"));
            campos.Add(new Campo("es1_cod", IdProduto, "Integer"));
            campos.Add(new Campo("es1_empresa", IdEmpresa, "Integer"));
            // Fechado is stored as status 1 and open lots as 0, and the lot queries only pick
            // status 0.
            campos.Add(new Campo("es1v_status", Fechado ? 1 : 0, "Integer"));
            campos.Add(new Campo("es1v_dtvalidade", DataValidade, "Date"));
            campos.Add(new Campo("es1v_quant", Quantidade, "Decimal"));

            Salvar(this);

            return Id > 0;
        }

        public static void AtualizarEstoqueLotes()
        {
            // The temporary table is created even when nothing gets inserted into it, so the drop
            // at the end is needed in every run.
            var queryMovimentacao = ProcessarMovimentacao();

            var query = $"select me.es1_cod, me.es1_empresa, sum(me.qtde) as qtde " +
                $" from {queryMovimentacao} me";

            // The filter matches product codes with an open positive lot in any company. A company
            // without such a lot still gets a total, and ProcessarEstoque then finds no lot there
            // and stops.
            query += $" where me.es1_cod in (select distinct es1_cod from es1v where es1v_status = 0 and es1v_quant > 0)";

            query += $" group by me.es1_cod, me.es1_empresa order by me.es1_empresa, me.es1_cod";

            using (var conexao = EvneNex.DB.DBHelper.ConexaoBD(EvneNex.DB.BancoConexao.velrivel))
            {
                using (var dr = EvneNex.DB.DBHelper.RecuperaReader(query, conexao))
                {
                    while (dr.Read())
                    {
                        var codigoProduto = dr.GetInt32(dr.GetOrdinal("es1_cod"));
                        var codigoEmpresa = dr.GetInt32(dr.GetOrdinal("es1_empresa"));
                        // A positive total means lots must be consumed and a negative one means
                        // quantity is added back; the sign comes from ProcessarMovimentacao.
                        var quantidade = dr.GetDecimal(dr.GetOrdinal("qtde"));

                        ProcessarEstoque(codigoProduto, codigoEmpresa, quantidade);
                    }
                }
            }

            // Runs after the reader is closed; an exception earlier in the method skips it.
            ExecutaQuery($"drop table if exists {queryMovimentacao}");
        }

        /// <summary>
        /// The query must return es1v_id, es1_cod, es1_empresa, es1_desc, es1v_quant, es1v_status
        /// and es1v_dtvalidade. A NULL validity date leaves DataValidade at DateTime.MinValue.
        /// Errors are logged and rethrown.
        /// </summary>
        private static List<ProdutoValidade> RecuperaListaDadoQuery(string query)
        {
            try
            {
                List<ProdutoValidade> lista = new();

                using (IDbConnection conn = EvneNex.DB.DBHelper.ConexaoBD(EvneNex.DB.BancoConexao.velrivel))
                {
                    using (IDataReader dr = EvneNex.DB.DBHelper.RecuperaReader(query, conn))
                    {
                        while (dr.Read())
                        {
                            var c = new ProdutoValidade
                            {
                                Id = dr.GetInt32(dr.GetOrdinal("es1v_id")),
                                IdProduto = dr.GetInt32(dr.GetOrdinal("es1_cod")),
                                IdEmpresa = dr.GetInt32(dr.GetOrdinal("es1_empresa")),
                                DescricaoProduto = dr.GetString(dr.GetOrdinal("es1_desc")),
                                Quantidade = dr.GetDecimal(dr.GetOrdinal("es1v_quant")),
                                Fechado = dr.GetInt32(dr.GetOrdinal("es1v_status")) == 1,
                            };

                            if (!dr.IsDBNull(dr.GetOrdinal("es1v_dtvalidade")))
                            {
                                c.DataValidade = dr.GetDateTime(dr.GetOrdinal("es1v_dtvalidade"));
                            }

                            c.AlimentaValoresCorrentes(dr);

                            lista.Add(c);
                        }
                    }
                }

                return lista;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, System.Reflection.MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Consumes lots in order of earliest expiry, then lowest id. Example: with 10 to consume
        /// and open lots of 4 and 9, the first lot is closed at 0 and 6 remain; the second drops to
        /// 3 and the loop ends. A total of -5 adds 5 to the earliest open lot in one pass, and zero
        /// skips the loop.
        /// </summary>
        private static void ProcessarEstoque(int codigoProduto, int codigoEmpresa, decimal quantidade)
        {
            var incluir = false;
            var quantidadeMedida = quantidade;

            // incluir marks the adding case; the quantity is made positive so one loop condition
            // serves both cases.
            if(quantidadeMedida < 0)
            {
                quantidadeMedida *= -1;
                incluir = true;
            }

            while (quantidadeMedida > 0)
            {
                var where = $" where v.es1_cod = {codigoProduto} and v.es1_empresa = {codigoEmpresa}";
                var queryLote = "select v.es1v_id, v.es1_cod, v.es1_empresa, v.es1v_quant, v.es1v_dtvalidade, p.es1_desc, v.es1v_status from es1v v" +
                                " inner join es1p p on p.es1_cod  = v.es1_cod" + where;

                // Only open lots with a quantity above zero qualify, so closed or emptied lots are
                // never picked again.
                var orderBy = " and v.es1v_status = 0 and v.es1v_quant > 0 "
                              + " order by v.es1v_dtvalidade, v.es1v_id limit 1";

                var loteProcessar = RecuperaListaDadoQuery(queryLote + orderBy).FirstOrDefault();

                if (loteProcessar == null)
                {
                    // With no open lot left, the rest of the quantity is dropped and nothing is
                    // written for it.
                    break;
                }

                var quantidadeAlterada = loteProcessar.Quantidade;

                // A lot that is fully used up is closed and zeroed, and its own quantity is what
                // gets subtracted from the remainder.
                if (!incluir && loteProcessar.Quantidade <= quantidadeMedida)
                {
                    loteProcessar.Fechado = true;
                    loteProcessar.Quantidade = 0;
                }
                else
                {
                    // Otherwise the whole remainder is applied to this lot, which finishes the
                    // loop.
                    quantidadeAlterada = quantidadeMedida;

                    if (incluir)
                    {
                        loteProcessar.Quantidade += quantidadeMedida;
                    }
                    else
                    {
                        loteProcessar.Quantidade -= quantidadeMedida;
                    }
                }

                // The audit text shows the remainder before this lot was applied, not the part
                // taken from the lot.
                var descricao = $"Alteração Automática do Produto: {loteProcessar.IdProduto:000000} - {loteProcessar.DescricaoProduto.Trim()} Quant: {quantidadeMedida} ";
                descricao += $"Data Validade: {Helper.FormataData(loteProcessar.DataValidade)}";
                Auditoria auditoria = new("Controle Validade", "Alteração", descricao)
                {
                    Empresa = codigoEmpresa,
                };
                // The audit entry is written before the lot itself is saved.
                auditoria.Gravar();

                loteProcessar.Gravar();

                if (incluir)
                {
                    // Adding needs only one lot, so the loop ends after the first pass.
                    quantidadeMedida = 0;
                }
                else
                {
                    quantidadeMedida -= quantidadeAlterada;
                }
            }
        }

        /// <summary>
        ///    Processa a movimentação do estoque
        /// </summary>
        private static string ProcessarMovimentacao()
        {
            // The window runs from the last daily close up to the system date; if the close is
            // later than the system date, both ends become the close date.
            var dataInicial = Helper.DataSistema();
            var dataUltimaValidacao = Interno.FechamentoDiario.UltimaExecucao();

            if(dataUltimaValidacao > dataInicial)
            {
                dataInicial = dataUltimaValidacao;
            }

            var nomeTabelaTemporaria = EvneNex.DB.DBHelper.RetornaNomeTabelaTemporaria();

            var sql = $"create table if not exists {nomeTabelaTemporaria} (es1_cod int(10) not null default '0', es1_empresa smallint(3) not null default '1', qtde decimal(16,3) not null default '0.000', index id_chave (es1_cod,es1_empresa)) ";
            ExecutaQuery(sql);
            // Table names and company codes are read once and reused for every month of the
            // window.
            var nomeTabelasMovimentacao = RecuperarTabelasMovimentacaoEstoque(dataUltimaValidacao, dataInicial);
            var filiais = RecuperaInformacoesFiliais();

            if (!filiais.Any() || !nomeTabelasMovimentacao.Any())
            {
                // With no companies or no movement tables, the empty temporary table is returned.
                return nomeTabelaTemporaria;
            }

            var dataProcessar = dataUltimaValidacao;

            while (dataProcessar <= dataInicial)
            {
                foreach (var empresa in filiais)
                {
                    // Example: company 7 gives mov007estoque followed by the month and the
                    // two-digit year of dataProcessar.
                    var nomeTabelaProcessar = $"mov{empresa:000}estoque{dataProcessar:MMyy}";

                    // A name must appear in the listed tables and also still exist when checked
                    // here.
                    if (nomeTabelasMovimentacao.Contains(nomeTabelaProcessar) && EvneNex.DB.DBHelper.TabelaExistente(nomeTabelaProcessar))
                    {
                        var sqlInsert = "insert into " + nomeTabelaTemporaria;

                        // Rows whose tipo is 'E' are negated and all others are added, so each
                        // product's sum is its net quantity in this company's table. The date
                        // range runs from dataProcessar to the end of the window.
                        sqlInsert += " select es1_cod, es1_empresa, sum(quant * (case when tipo = 'E' then -1 else 1 end)) as quant from " + nomeTabelaProcessar;
                        sqlInsert += " where hist not like '%Reserva%' and data between ";
                        sqlInsert += " '" + Helper.FormataData(dataProcessar) + "' and '" + Helper.FormataData(dataInicial) + "'";
                        sqlInsert += " and modulo in ('Transf', 'PV','DAVPREVENDA','FA7','TRANS','TROCAFOR','TROCA','ECF','FDL','ROMANEIO','PERDA','TIM','TROCAFOR PADRAO','Fechamento Encomenda')";
                        sqlInsert += " group by es1_cod";
                        ExecutaQuery(sqlInsert);
                    }
                }

                // After the first pass the date moves to day 1 of the next month, so only the
                // first month starts partway through, at the last close.
                dataProcessar = new DateTime(dataProcessar.Year, dataProcessar.Month, 1).AddMonths(1);
            }

            return nomeTabelaTemporaria;
        }

        private static List<string> RecuperarTabelasMovimentacaoEstoque(DateTime dataInicial, DateTime dataFinal)
        {
            try
            {
                List<string> lista = new();

                // When both dates fall in one year, the pattern is narrowed to names ending in
                // that two-digit year. Across years, every movement table in the configured schema
                // is listed.
                var sql = "select table_name from information_schema.tables where table_name like 'mov%estoque%";

                if (dataInicial.Year == dataFinal.Year)
                {
                    sql += $"{dataInicial:yy}";
                }

                sql += "' and table_schema = '" + EvneNex.Repositorio.Ini.NomeBanco + "'";

                using (IDbConnection conn = EvneNex.DB.DBHelper.ConexaoBD(EvneNex.DB.BancoConexao.velrivel))
                {
                    using (IDataReader dr = EvneNex.DB.DBHelper.RecuperaReader(sql, conn))
                    {
                        while (dr.Read())
                        {
                            lista.Add(dr.GetString(dr.GetOrdinal("table_name")));
                        }
                    }
                }

                return lista;
            }
            catch
            {
                throw;
            }
        }

        private static List<int> RecuperaInformacoesFiliais()
        {
            try
            {
                List<int> lista = new();

                // Companies come from es1v rows of any status, so a company with only closed lots
                // is still scanned.
                var query = @"select distinct es1_empresa from es1v";

                using (IDbConnection conn = EvneNex.DB.DBHelper.ConexaoBD(EvneNex.DB.BancoConexao.velrivel))
                {
                    using (IDataReader dr = EvneNex.DB.DBHelper.RecuperaReader(query, conn))
                    {
                        while (dr.Read())
                        {
                            lista.Add(dr.GetInt32(dr.GetOrdinal("es1_empresa")));
                        }
                    }
                }

                return lista;
            }
            catch
            {
                throw;
            }
        }
    }
}
