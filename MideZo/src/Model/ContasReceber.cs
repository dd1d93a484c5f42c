/*
 * Represents a receivable title stored in table fn1, keyed by fn1_num and fn1_empresa, on top of
 * the shared financial fields of Financeiro. Gravar copies the properties into the inherited field
 * list and passes them to the inherited Salvar, adding a number-and-company condition once the
 * object has an Id. The static searches build SQL text, read each row into a new object and pass
 * the reader to AlimentaValoresCorrentes. Localizar and ChequesParaProcessamento go through
 * ExecutarBusca, while TitulosParaBaixaAutomatica runs its own query that also joins the cash and
 * wallet tables. Every search in the file excludes rows whose cg6_cod is -1, and each reader
 * computes a net value from the extra-fee table.
 */
using MideZo.Model.VipCommerce.Api;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using EvneNex.DB;

namespace MideZo.Model
{
    public class ContasReceber : Financeiro
    {
       
        public long Parcela { get; set; }
        public string NumeroCheque { get; set; }
        public DateTime? DataCheque { get; set; }
        public DateTime? Databaixa { get; set; }
        public DateTime? DataDevolucaoCheque { get; set; }
        public string Motivo { get; set; }
        public string Recto { get; set; }
        /// <summary>
        /// Only TitulosParaBaixaAutomatica fills this, from the tes_caixa number (0 when the title
        /// has no cash row). Gravar does not write it, and it does not write TipoTitulo,
        /// DescontoBaixa or ValorLiquido either.
        /// </summary>
        public TesourariaCaixa TesourariaCaixa { get; set; }       
        public string TipoTitulo { get; set; }
        #region Construtores
        public ContasReceber()
        {
            NomeTabela = "fn1";
            NomeCampoId = "fn1_num";
        }

        #endregion

        #region Métodos

        public bool Gravar()
        {
            // Clearing first keeps a repeated call from adding each field a second time.
            campos.Clear();

            campos.Add(new LinearMonitorCommons.Model.Campo("fn1_empresa", EmpresaCodigo, "Integer"));
            campos.Add(new LinearMonitorCommons.Model.Campo("fn1_doc", Documento, "String"));
            campos.Add(new LinearMonitorCommons.Model.Campo("cc_cod", CentroCustoCodigo, "Integer"));
            campos.Add(new LinearMonitorCommons.Model.Campo("cg6_cod", BancoCodigo, "Integer"));
            campos.Add(new LinearMonitorCommons.Model.Campo("fn1_valor", Valor, "Decimal"));
            campos.Add(new LinearMonitorCommons.Model.Campo("fnb_cod", NaturezaCodigo, "Integer"));
            campos.Add(new LinearMonitorCommons.Model.Campo("fn1_hist", Historico, "String"));
            campos.Add(new LinearMonitorCommons.Model.Campo("fn1_parc", Parcela, "Integer"));
            campos.Add(new LinearMonitorCommons.Model.Campo("fn1_juros", Juros, "Decimal"));
            campos.Add(new LinearMonitorCommons.Model.Campo("fn1_multa", Multa, "Decimal"));
            campos.Add(new LinearMonitorCommons.Model.Campo("fn1_desconto", Desconto, "Decimal"));
            campos.Add(new LinearMonitorCommons.Model.Campo("fn1_cheque", NumeroCheque, "String"));
            campos.Add(new LinearMonitorCommons.Model.Campo("fn1_dtcheque", DataCheque, "DateTime"));
            campos.Add(new LinearMonitorCommons.Model.Campo("fn1_dtbaixa", Databaixa, "DateTime"));
            campos.Add(new LinearMonitorCommons.Model.Campo("fn1_devcheque", DataDevolucaoCheque, "Date"));
            campos.Add(new LinearMonitorCommons.Model.Campo("fn1_motivo", Motivo, "String"));
            campos.Add(new LinearMonitorCommons.Model.Campo("fn1_recto", Recto, "String"));

            // While Id is still 0 the condition stays empty. Otherwise it targets the row by
            // Numero and company: Numero 15 with EmpresaCodigo 2 gives "fn1_num = 15  and
            // fn1_empresa = 2". The test reads Id but the condition uses Numero, and the readers
            // in this class set both from fn1_num.
            string condicao = string.Empty;

            if (this.Id != 0)
            {
                condicao = string.Format("fn1_num = {0}  and fn1_empresa = {1}", Numero, EmpresaCodigo);
            }

            // Salvar's return value becomes the new Id, and only a value above zero counts as
            // success. A zero or negative result therefore makes Gravar return false and also
            // overwrites the previous Id.
            Id = base.Salvar(this, condicao);

            return Id > 0;
        }

        #endregion

        #region Busca

        /// <summary>
        /// Selects unsettled cheque titles whose real due date is at least diasCarencia days before
        /// the system date. With diasCarencia 3, a title due four days ago qualifies and one due
        /// two days ago does not. The cut-off is rendered by FormataData and compared as quoted
        /// text, and a negative diasCarencia moves it into the future.
        /// </summary>
        public static List<ContasReceber> ChequesParaProcessamento(long codigoEmpresa, int diasCarencia)
        {
            string data = LinearMonitorCommons.Helper.FormataData(LinearMonitorCommons.Helper.DataSistema().AddDays(-diasCarencia), 0);

            string query = " a.fn1_dtbaixa is null and a.fn1_motivodevolucao = 0 and a.cg1_banco_num <> 0 ";
            query += "and a.fn1_vencreal <= '" + data + "' ";
            query += string.Format("and a.fn1_empresa = {0} and a.cg6_cod <> -1 ", codigoEmpresa);

            return ExecutarBusca(query);
        }

        /// <summary>
        /// Returns the first row for the number and company, or null when none matches. The
        /// grouping in ExecutarBusca leaves at most one row per pair.
        /// </summary>
        public static ContasReceber Localizar(long numero, int empresaCodigo)
        {
            ContasReceber contasReceber = null;

            List<ContasReceber> contasReceberes = ExecutarBusca(string.Format("a.fn1_num = {0} and a.fn1_empresa = {1} and a.cg6_cod <> -1", numero, empresaCodigo));

            if (contasReceberes.Count > 0)
            {
                contasReceber = contasReceberes[0];
            }

            return contasReceber;
        }

        /// <summary>
        /// Lists open titles due between the two dates, inclusive at both ends as SQL BETWEEN is,
        /// whose wallet has baixa_automatica = 1, each paired with its tes_caixa number. Exceptions
        /// are logged with the method name and rethrown unchanged.
        /// </summary>
        public static List<ContasReceber> TitulosParaBaixaAutomatica(DateTime dataVencimentoInicial, DateTime dataVencimentoFinal)
        {
            try
            {
                List<ContasReceber> contasReceber = new List<ContasReceber>();

                // The left join on tes_caixa keeps titles that have no cash row, and the if()
                // turns their missing numero into 0.
                string query = "select if(a.numero is null, 0, a.numero) as numero, b.fn1_recto, b.fn1_num, b.fn1_empresa, b.fnb_Cod, b.fn1_doc, b.fn1_valor, b.fn1_desconto, b.cg6_cod, b.fn1_cheque, b.cc_cod, b.fn1_parc, b.fn1_dtbaixa, b.fa7_vdesc, b.fn1_multa";

                // The net value is fn1_valor plus each extra fee. A fee is added as its absolute
                // value when its type's tp_operacao is '+', and subtracted otherwise, including
                // when st_taxas has no matching type. Coalesce gives 0 when there are no fees, and
                // the sum is rounded to two places. Example: a value of 100 with fees 5 ('+') and
                // 2 ('-') gives 103.
                query += ",b.fn1_valor + (select round(coalesce(sum(case when e.tp_operacao = '+' then abs(f.vlr_taxa) else f.vlr_taxa * -1 end), 0), 2)";
                query += " from fn1_taxaextra f";
                query += " left join st_taxas e on f.cod_taxa = e.tab_cod";
                query += " where f.fn1_num = b.fn1_num and f.fn1_empresa = b.fn1_empresa) valorliquido";

                query += " from fn1 b";
                query += " left join tes_caixa a on b.fn1_num = a.fn1_num and b.fn1_empresa = a.codempresa";

                // The inner join drops any title whose wallet is not found for the same company or
                // is not flagged with baixa_automatica = 1.
                query += " inner join carteiras c on c.codigo = b.tes_carteira and c.empresa = b.fn1_empresa and c.baixa_automatica = 1";

                query += " where b.fn1_dtbaixa is Null and b.fn1_vencreal between '" + LinearMonitorCommons.Helper.FormataData(dataVencimentoInicial, 0) +
                    "' and '" + LinearMonitorCommons.Helper.FormataData(dataVencimentoFinal, 0) + "' and b.cg6_cod <> -1";

                // Grouping by title and company collapses the extra rows a title gets when several
                // tes_caixa rows match it.
                query += " group by b.fn1_num,b.fn1_empresa ";
              
                // Sorting on the first column orders by cash number, so titles without a cash row
                // (0) come first.
                query += " order by 1 asc";

                using (IDbConnection conexao = EvneNex.DB.DBHelper.ConexaoBD(EvneNex.DB.BancoConexao.velrivel))
                {
                    using (IDataReader dr = EvneNex.DB.DBHelper.RecuperaReader(query, conexao))
                    {
                        while (dr.Read())
                        {
                            // These columns are read without null checks, so each must be non-null
                            // in every selected row. DescontoBaixa takes fn1_desconto while
                            // Desconto takes fa7_vdesc. Databaixa is set to the current local time
                            // instead of the column value, which the where clause keeps null.
                            ContasReceber item = new ContasReceber()
                            {
                                Id = dr.GetInt32(dr.GetOrdinal("fn1_num")),
                                Numero = dr.GetInt32(dr.GetOrdinal("fn1_num")),
                                TesourariaCaixa = new TesourariaCaixa(dr.GetInt32(dr.GetOrdinal("numero"))),
                                EmpresaCodigo = dr.GetInt16(dr.GetOrdinal("fn1_empresa")),
                                BancoCodigo = dr.GetInt32(dr.GetOrdinal("cg6_cod")),
                                Recto = dr.GetString(dr.GetOrdinal("fn1_recto")),
                                NaturezaCodigo = dr.GetString(dr.GetOrdinal("fnb_Cod")),
                                Documento = dr.GetString(dr.GetOrdinal("fn1_doc")),
                                Valor = dr.GetDecimal(dr.GetOrdinal("fn1_valor")),
                                CentroCustoCodigo = dr.GetInt32(dr.GetOrdinal("cc_cod")),
                                DescontoBaixa = dr.GetDecimal(dr.GetOrdinal("fn1_desconto")),                               
                                Desconto = dr.GetDecimal(dr.GetOrdinal("fa7_vdesc")),
                                Multa = dr.GetDecimal(dr.GetOrdinal("fn1_multa")),                             
                                Databaixa = DateTime.Now,                              
                                Parcela = dr.GetInt32(dr.GetOrdinal("fn1_parc")),
                                ValorLiquido = dr.GetDecimal(dr.GetOrdinal("valorliquido"))
                            };

                            item.AlimentaValoresCorrentes(dr);
                            contasReceber.Add(item);
                        }
                    }
                }

                return contasReceber;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Shared reader for Localizar and ChequesParaProcessamento. The filter is pasted after
        /// WHERE as raw SQL, so it must refer to fn1 through alias a. Nullable columns are copied
        /// only when present; otherwise strings and dates stay null and the cost-centre code stays
        /// 0.
        /// </summary>
        private static List<ContasReceber> ExecutarBusca(string filtro)
        {
            try
            {
                List<ContasReceber> lista = new List<ContasReceber>();
                string query = "select a.fn1_valor,a.fn1_doc,a.fnb_cod,a.fn1_num,a.fn1_parc,a.cc_cod,a.fn1_empresa,a.cg6_cod,a.fn1_hist,a.fn1_recto ";
                query += ",a.fn1_juros, a.fn1_multa, a.fn1_desconto, a.fn1_cheque, a.fn1_dtcheque,a.fn1_dtbaixa,a.fn1_devcheque,a.fn1_motivo,a.fn1_tipo ";
                // Same net-value formula as in TitulosParaBaixaAutomatica. The subquery declares
                // its own alias b, so it sums the title's fees independently of the outer join.
                query += ",a.fn1_valor + (select round(coalesce(sum(case when c.tp_operacao = '+' then abs(b.vlr_taxa) else b.vlr_taxa * -1  end),0),2) from fn1_taxaextra b ";
                query += " left join st_taxas c on b.cod_taxa = c.tab_cod where b.fn1_num = a.fn1_num and b.fn1_empresa = a.fn1_empresa) valorliquido ";
                query += " from fn1 a ";
                // This join repeats a title once per extra fee, and the group by below brings it
                // back to one row per number and company.
                query += " left join fn1_taxaextra b on a.fn1_num = b.fn1_num and a.fn1_empresa = b.fn1_empresa ";
                query += "where " + filtro;
                query += " group by a.fn1_num,a.fn1_empresa ";

                using (IDbConnection conexao = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
                {
                    using (IDataReader dr = EvneNex.DB.DBHelper.RecuperaReader(query, conexao))
                    {
                        while (dr.Read())
                        {
                            ContasReceber item = new ContasReceber()
                            {
                                Id = dr.GetInt32(dr.GetOrdinal("fn1_num")),
                                Numero = dr.GetInt32(dr.GetOrdinal("fn1_num")),
                                EmpresaCodigo = dr.GetInt16(dr.GetOrdinal("fn1_empresa")),
                                BancoCodigo = dr.GetInt32(dr.GetOrdinal("cg6_cod")),
                                Valor = dr.GetDecimal(dr.GetOrdinal("fn1_valor")),
                                Parcela = dr.GetInt64(dr.GetOrdinal("fn1_parc")),
                                Juros = dr.GetDecimal(dr.GetOrdinal("fn1_juros")),
                                Multa = dr.GetDecimal(dr.GetOrdinal("fn1_multa")),
                                Desconto = dr.GetDecimal(dr.GetOrdinal("fn1_desconto")),
                                NumeroCheque = dr.GetString(dr.GetOrdinal("fn1_cheque")),
                                Recto = dr.GetString(dr.GetOrdinal("fn1_recto")),
                                TipoTitulo = dr.GetString(dr.GetOrdinal("fn1_tipo")),
                                ValorLiquido = dr.GetDecimal(dr.GetOrdinal("valorliquido"))
                            };
                            if (!dr.IsDBNull(dr.GetOrdinal("fn1_doc"))) item.Documento = dr.GetString(dr.GetOrdinal("fn1_doc"));
                            if (!dr.IsDBNull(dr.GetOrdinal("cc_cod"))) item.CentroCustoCodigo = dr.GetInt32(dr.GetOrdinal("cc_cod"));
                            if (!dr.IsDBNull(dr.GetOrdinal("fnb_cod"))) item.NaturezaCodigo = dr.GetString(dr.GetOrdinal("fnb_cod"));
                            if (!dr.IsDBNull(dr.GetOrdinal("fn1_hist"))) item.Historico = dr.GetString(dr.GetOrdinal("fn1_hist"));
                            // Dates are read as text and parsed with DateTime.Parse under the
                            // current culture. The provider must therefore return them as strings
                            // in a format that culture accepts.
                            if (!dr.IsDBNull(dr.GetOrdinal("fn1_dtcheque"))) item.DataCheque = DateTime.Parse(dr.GetString(dr.GetOrdinal("fn1_dtcheque")));
                            if (!dr.IsDBNull(dr.GetOrdinal("fn1_dtbaixa"))) item.Databaixa = DateTime.Parse(dr.GetString(dr.GetOrdinal("fn1_dtbaixa")));
                            if (!dr.IsDBNull(dr.GetOrdinal("fn1_devcheque"))) item.DataDevolucaoCheque = DateTime.Parse(dr.GetString(dr.GetOrdinal("fn1_devcheque")));
                            if (!dr.IsDBNull(dr.GetOrdinal("fn1_motivo"))) item.Motivo = dr.GetString(dr.GetOrdinal("fn1_motivo"));
                         
                            item.AlimentaValoresCorrentes(dr);
                            lista.Add(item);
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

        #endregion
    }
}
