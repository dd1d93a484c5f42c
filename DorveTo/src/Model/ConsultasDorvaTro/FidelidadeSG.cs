/*
 * Reads and changes a customer's loyalty point balance for point-of-sale queries, and reports it
 * back. Each public method splits a pipe-separated ParametroConsulta, reads settings through
 * DBHelper.LerParametro, runs SQL built by string concatenation, and writes its results into the
 * caller's dictionary. FIDELIDADE_TIPO selects the balance model: 1 keeps one running total in
 * cg1.cg1_fdlpontos, while the other types keep one fidelidade row per credit and draw on its
 * fdl_pontoresto. ConsultaResgate reports the balance and redemption mode, BaixaResgate records a
 * redemption and debits points, EstornoResgate gives points back and deletes the latest
 * redemption, and Extrato summarizes recent activity. Each method catches any exception, logs it
 * and returns false.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Runtime.Serialization;
using System.Data;

using EvneNex;
using EvneNex.DB;
using EvneNex.Model;

using DorveTo.Controllers;

namespace DorveTo.Model.ConsultasDorvaTro
{
    /// <summary>
    /// Derives from BaseModel; the unqualified ExecutaQueryDT calls below go to that base, and the
    /// other statements run through BaseModel.ExecutaQuery.
    /// </summary>
    [DataContract]
    class FidelidadeSG : EvneNex.Model.BaseModel
    {
        /// <summary>
        /// Static check that logs its start and end and returns true whenever no exception is
        /// thrown, so the result says nothing about whether a customer was found or a password
        /// matched. Any exception is logged with the last SQL text and returns false.
        /// </summary>
        public static Boolean Validar_Credito_Fidelidade(string ParametroConsulta)
        {
            string csql = "";
            try
            {
                Util.CriarLog("Iniciando verificação de Validação do Crédito de Fidelidade", "FidelidadeSG", "Validar_Credito_Fidelidade");
                DataRow dr;

                int nTotReg = 0;
                uint lPontos = 0;

                var sCod = ParametroConsulta.PadLeft(20);
                // PadRight followed by Trim gives the same result as Trim alone, for example " 123
                // " becomes "123".
                var sCodTrimRight = ParametroConsulta.PadRight(20).Trim();

                int iBuscarCNPJ = 0;
                int iTipoBusca = 0;
                String cCNPJ = "";
                String cSenhaTel = "";

                if (iBuscarCNPJ == 1)
                {
                    // PadLeft then Trim strips surrounding whitespace, so a code typed with spaces
                    // still matches the stored value.
                    cCNPJ = ParametroConsulta.PadLeft(20).Trim();
                    // Somente quando o nro digitado no CPF/CGC tiver até 11 dígitos
                    switch (iTipoBusca)
                    {
                        case 1: // Busca somente CPF
                            // The length picks the column: a value of up to 11 characters is
                            // looked up in cg1_cpf, and a longer one, such as 14 digits, in
                            // cg1_cgc.
                            if (cCNPJ.Length <= 11)
                            {
                                // Single quotes are doubled so the value stays inside the SQL
                                // literal. LerNome returns the matching cg1_cod, which becomes the
                                // customer key used by the later queries.
                                nTotReg = Convert.ToInt32(DBHelper.LerNome("cg1", "cg1_cpf = '" + cCNPJ.Replace("'", "''") + "'", "cg1_cod", "N"));
                            }
                            else
                            {
                                nTotReg = Convert.ToInt32(DBHelper.LerNome("cg1", "cg1_cgc = '" + cCNPJ.Replace("'", "''") + "'", "cg1_cod", "N"));
                            }
                            break;
                        case 2: // Busca somente Código
                            nTotReg = Convert.ToInt32(DBHelper.LerNome("cg1", "cg1_cod = '" + cCNPJ.Replace("'", "''") + "'", "cg1_cod", "N"));
                            break;
                        case 3: // Busca somente Código do cliente da Cartão Fidelidade
                            nTotReg = Convert.ToInt32(DBHelper.LerNome("cg1", "cg1_cartao = '" + cCNPJ.Replace("'", "''") + "'", "cg1_cod", "N"));
                            break;
                    }
                }
                // A non-zero nTotReg means a customer code was found; zero skips every further
                // lookup.
                if (nTotReg != 0)
                {
                    // The literal "SIM" chooses reading the points column instead of checking
                    // active flags and the phone password.
                    if (cSenhaTel == "SIM")
                    {
                        lPontos = Convert.ToUInt32(DBHelper.LerNome("cg1", "cg1_cod = " + nTotReg.ToString(), "cg1_pontuafidel", "N"));
                    }
                    else
                    {
                        if (Convert.ToInt32(DBHelper.LerNome("cg1", "cg1_cod = " + nTotReg.ToString(), "cg1_ativo2", "N")) != 0)
                        {
                            Convert.ToInt32(DBHelper.LerNome("cg1", "cg1_cod = " + nTotReg.ToString(), "cg1_ativo", "N"));
                        }
                        // The password lookup runs only when the parameter has non-blank text.
                        if (sCodTrimRight.Trim() != "")
                        {
                            csql = "select cg1_senha from cg1_tel where cg1_cod = " + nTotReg.ToString();

                            Util.CriarLog("Verificando dados de contato do cliente, csql: " + csql, "FidelidadeSG", "Validar_Credito_Fidelidade");

                            DataTable dtFidelidade = ExecutaQueryDT(csql);

                            if (dtFidelidade != null && dtFidelidade.Rows.Count > 0)
                            {
                                foreach (DataRow drFidelidade in dtFidelidade.Rows)
                                {
                                    dr = drFidelidade;
                                    // Both sides are trimmed before comparing, and
                                    // PadRight(10).Trim() equals a plain Trim. The loop stops at
                                    // the first cg1_tel row whose password matches.
                                    if (dr["cg1_senha"].ToString().Trim() == ParametroConsulta.PadRight(10).Trim())
                                    {
                                        break;
                                    }
                                }
                            }
                            // The table is disposed whether or not any row matched.
                            if (dtFidelidade != null) dtFidelidade.Dispose();
                        }
                        // cCNPJ is reused here to hold the customer name read as a character
                        // column ("C").
                        cCNPJ = DBHelper.LerNome("cg1", "cg1_cod = " + nTotReg.ToString(), "cg1_nome", "C");
                        if (DBHelper.LerParametro("SUP_FIDELIDADE_ENVIAR_ANIVERSARIO", true, 9999) == "1")
                        {
                            string cAniversario = DBHelper.LerNome("cg1", "cg1_cod = " + nTotReg.ToString(), "cg1_data", "S").ToString();
                        }
                    }
                }

                Util.CriarLog("Fim da rotina de Validação de Crédito de Fidelidade", "FidelidadeSG", "Validar_Credito_Fidelidade");
                return true;
            }
            catch (Exception e)
            {
                // csql holds the last statement built before the failure, or stays empty if none
                // was built.
                Util.CriarLog("Erro na rotina, csql: " + csql + " / Erro: " + e.Message + " / " + e.StackTrace, "FidelidadeSG", "Validar_Credito_Fidelidade", false, true);
                return false;
            }
        }

        /// <summary>
        /// Fills data with the redemption mode (fdl_TPResgate), current balance (fdl_pontosatual),
        /// fixed points factor (fdl_pontosreal) and value bands (fdl_faixas). sParams[0] must be
        /// the customer code.
        /// </summary>
        public Boolean ConsultaResgate(ConsultasSGController.DadosConsulta Consulta, ref Dictionary<string, object> data)
        {
            string csql = "";
            try
            {
                Util.CriarLog("Iniciando rotina de Consulta de Resgate de Pontos", "FidelidadeSG", "ConsultaResgate");

                DataRow dr;

                var sfaixas = "";

                decimal dPontosReal = 0;
                // Convert.ToString turns a null parameter into an empty string. Then sParams[0] is
                // empty, and Convert.ToInt64 below throws, which is caught and returns false.
                String[] sParams = Convert.ToString(Consulta.ParametroConsulta).Split('|');

                int iTipoFidelidade = Convert.ToInt32(DBHelper.LerParametro("FIDELIDADE_TIPO", true));
                int iTipoResgate = Convert.ToInt32(DBHelper.LerParametro("PDV_FIDELIDADE_FORMA_RESGATE", true));
                decimal dPontosAtual = 0;

                if (iTipoFidelidade == 1)
                {
                    // Converting to Int64 and back puts only digits in the SQL, for example "0042"
                    // becomes "42", and a non-number throws before any query runs.
                    dPontosAtual = Convert.ToDecimal(DBHelper.LerNome("cg1", "cg1_cod = " + Convert.ToInt64(sParams[0]).ToString(), "cg1_fdlpontos", "N"));
                }
                else
                {
                    // Balance for the per-credit model is the sum of remaining points on rows
                    // still active (fdl_ativo = 0). BaixaResgate sets fdl_ativo to 1 when points
                    // expire.
                    dPontosAtual = Convert.ToDecimal(DBHelper.LerNome("fidelidade", "cg1_cod = " + Convert.ToInt64(sParams[0]).ToString() + " and fdl_ativo = 0", "sum(fdl_pontoresto)", "N", "cg1_fdlpontos"));
                }

                Util.CriarLog("iTipoFidelidade = " + iTipoFidelidade.ToString() + " / iTipoResgate = " + iTipoResgate.ToString() + " / dPontosAtual = " + dPontosAtual.ToString(), "FidelidadeSG", "BaixaResgate");

                // Mode 1 reads a fixed points factor and mode 2 lists value bands. Any other mode
                // leaves fdl_pontosreal at 0 and fdl_faixas empty.
                if (iTipoResgate == 1) // Qtd de Pontos Fixa
                {
                    dPontosReal = Convert.ToDecimal(DBHelper.LerParametro("PDV_FIDELIDADE_FATOR_RESGATE", true));
                }
                else if (iTipoResgate == 2) // Faixas de Valores
                {
                    // Bands are tied to the store through the _filial table. Only active bands are
                    // taken, highest fdl_valor first, and distinct drops the repeats the join can
                    // produce.
                    csql = "select distinct c.* from fidelidade_resgate_faixas c";
                    csql += " inner join fidelidade_resgate_faixas_filial d on d.fdl_codigo = c.fdl_codigo ";
                    csql += " where d.fdl_empresa = " + Convert.ToInt32(Consulta.Loja).ToString();
                    csql += " and c.fdl_ativo = 1 order by c.fdl_valor desc";

                    Util.CriarLog("Verificando Faixa de Valores, csql: " + csql, "FidelidadeSG", "ConsultaResgate");

                    DataTable dtFidelidade = ExecutaQueryDT(csql);

                    if (dtFidelidade != null && dtFidelidade.Rows.Count > 0)
                    {
                        foreach (DataRow drFidelidade in dtFidelidade.Rows)
                        {
                            dr = drFidelidade;

                            // A newline goes before every band except the first. The else branch
                            // leaves sfaixas empty, as it already was.
                            if (sfaixas != "")
                            {
                                sfaixas += Environment.NewLine;
                            }
                            else
                            {
                                sfaixas = "";
                            }

                            // Each band becomes "codigo|descricao|pontos|valor", for example two
                            // rows give "3|...|500|50" and "1|...|100|10" joined by
                            // Environment.NewLine.
                            sfaixas = sfaixas + dr["fdl_codigo"] + "|" + dr["fdl_descricao"] + "|" + dr["fdl_pontos"] + "|" + dr["fdl_valor"];
                        }
                        Util.CriarLog("Faixa de Valores: " + sfaixas, "FidelidadeSG", "ConsultaResgate");
                    }

                    if (dtFidelidade != null) dtFidelidade.Dispose();
                }

                // Dictionary.Add throws if a key is already present. The exception is caught and
                // the method returns false, and keys added before it stay in data.
                data.Add("fdl_TPResgate", iTipoResgate.ToString());
                data.Add("fdl_pontosatual", dPontosAtual.ToString());
                data.Add("fdl_pontosreal", dPontosReal.ToString());
                data.Add("fdl_faixas", sfaixas);

                Util.CriarLog("Finalizando rotina de consulta de Resgate", "FidelidadeSG", "ConsultaResgate");
                return true;
            }
            catch (Exception e)
            {
                Util.CriarLog("Falha ao realizar Consulta de Resgate, csql: " + csql + " / Erro: " + e.Message + " / Linha: " + e.StackTrace, "FidelidadeSG", "ConsultaResgate", false, true);
                return false;
            }
        }

        /// <summary>
        /// Expects sParams as [0] customer code, [2] redemption date, [3] text appended to the hour
        /// column, and [4] points redeemed; sParams[1] is not read here. Sets fdl_baixado to "1" on
        /// success.
        /// </summary>
        public Boolean BaixaResgate(ConsultasSGController.DadosConsulta Consulta, ref Dictionary<string, object> data)
        {
            string csql = "";
            try
            {
                Util.CriarLog("Iniciando rotina de Baixa de Resgate Pontos Fidelidade", "ConsultasSG", "BaixaResgate");

                DataRow dr = null;

                String[] sParams = Convert.ToString(Consulta.ParametroConsulta).Split('|');

                int iTipoFidelidade = Convert.ToInt32(DBHelper.LerParametro("FIDELIDADE_TIPO", true));
                int iTipoResgate = Convert.ToInt32(DBHelper.LerParametro("PDV_FIDELIDADE_FORMA_RESGATE", true));
                int iValidadePontos = Convert.ToInt32(DBHelper.LerParametro("FIDELIDADE_VALIDADE_PONTOS", true));

                Util.CriarLog("iTipoFidelidade = " + iTipoFidelidade.ToString() + " / iTipoResgate: " + iTipoResgate.ToString() + " / iValidadePontos: " + iValidadePontos.ToString(), "ConsultasSG", "BaixaResgate");

                // Both codes come from clsGeral.ProxCod before the header insert that uses them.
                long iProxResgate = clsGeral.ProxCod("fidelidade_resgate", "codresgate");
                long iProxSequencial = clsGeral.ProxCod("fidelidade_resgate", "sequencial");

                Util.CriarLog("codresgate = " + iProxResgate.ToString() + " / codsequencial = " + iProxSequencial.ToString(), "ConsultasSG", "BaixaResgate");

                // The date is parsed with Convert.ToDateTime and written as yyyy-MM-dd. The points
                // text goes through Util.gVgPt before being placed in the SQL.
                csql = "insert into fidelidade_resgate(codresgate,sequencial,cg1_cod,data,pontosresgate,codempresa) values(" +
                      iProxResgate.ToString() + "," +
                      iProxSequencial.ToString() + "," +
                      Convert.ToInt64(sParams[0]).ToString() + ",'" +
                      Convert.ToDateTime(sParams[2]).ToString("yyyy-MM-dd") + "'," +
                      Util.gVgPt(sParams[4], false) + "," +
                      Convert.ToInt32(Consulta.Loja).ToString() +
                      ")";

                Util.CriarLog("Inserindo registro de fidelidade_resgate, csql: " + csql, "ConsultasSG", "BaixaResgate");

                BaseModel.ExecutaQuery(csql);

                // The item code is fetched only after the header row exists.
                long iProxResgaItem = clsGeral.ProxCod("fidelidade_resgateitens", "rsg_cod");

                // The item links to the header through codresgate and codempresa, and
                // EstornoResgate deletes both rows by that pair. prm_cod is the literal 999999 and
                // the quantity is 1. rsg_hora is "00:00:00 " followed by sParams[3] with quotes
                // doubled.
                csql = "insert into fidelidade_resgateitens(cg1_cod,prm_cod,rsg_pontos,rsg_data,rsg_hora,rsg_cod,rsg_quant,codresgate,codempresa) values(" +
                      Convert.ToInt64(sParams[0]).ToString() + ",999999," +
                      Util.gVgPt(sParams[4], false) + ",'" +
                      Convert.ToDateTime(sParams[2]).ToString("yyyy-MM-dd") + "','00:00:00 " + sParams[3].ToString().Replace("'", "''") + "'," +
                      iProxResgaItem.ToString() + ",1," + iProxResgate.ToString() + "," + Convert.ToInt32(Consulta.Loja).ToString() + ")";

                Util.CriarLog("Inserido registro de fidelidade_resgateitens, csql: " + csql, "ConsultasSG", "BaixaResgate");

                BaseModel.ExecutaQuery(csql);

                // A validity of N months marks as inactive every fidelidade row dated before the
                // redemption date minus N months. The statement has no cg1_cod filter, so it
                // applies to rows of all customers. It runs before the debit, so the loop below,
                // which reads only fdl_ativo = 0, no longer sees those rows.
                if (iValidadePontos != 0)
                {
                    csql = "update fidelidade set fdl_ativo = 1 where fdl_data < '" +
                    Convert.ToDateTime(sParams[2]).AddMonths(-iValidadePontos).ToString("yyyy-MM-dd") +
                    "' and fdl_ativo = 0";

                    BaseModel.ExecutaQuery(csql);
                    Util.CriarLog("Realizado a baixa de pontos a vencer na tabela fidelidade, csql: " + csql, "ConsultasSG", "BaixaResgate");
                }

                // Type 1 keeps a single running total, so the redemption is one subtraction on the
                // customer row.
                if (iTipoFidelidade == 1)
                {
                    csql = "update cg1 set cg1_fdlpontos = cg1_fdlpontos - " + Util.gVgPt(sParams[4].ToString(), false) + " where cg1_cod = " + Convert.ToInt64(sParams[0]).ToString();
                    BaseModel.ExecutaQuery(csql);
                    Util.CriarLog("Realizado a baixa de pontos a vencer na tabela cg1, csql: " + csql, "ConsultasSG", "BaixaResgate");
                }
                else
                {
                    // The per-credit model takes points from the oldest credits first, ordered by
                    // fdl_data and then fdl_cod.
                    decimal dPontos = Convert.ToDecimal(sParams[4]);

                    csql = "select fdl_pontoresto,fdl_cod, fdl_empresa from fidelidade where fdl_ativo = 0 and fdl_pontoresto > 0 and";
                    csql += " cg1_cod = " + Convert.ToInt64(sParams[0]).ToString() + " order by fdl_data, fdl_cod";

                    Util.CriarLog("Iniciando verificação de pontos restantes de fidelidade, csql: " + csql, "ConsultasSG", "BaixaResgate");

                    DataTable dtFidelidade = ExecutaQueryDT(csql);

                    if (dtFidelidade != null && dtFidelidade.Rows.Count > 0)
                    {
                        foreach (DataRow drFidelidade in dtFidelidade.Rows)
                        {
                            dr = drFidelidade;
                            // A credit worth less than the remaining amount is zeroed, and
                            // otherwise it is reduced and the loop stops. For example, to redeem
                            // 150 from rows holding 100 and 80: the first row is set to 0, leaving
                            // 50, and the second becomes 80 - 50 = 30. An exact match, such as 100
                            // against 100, takes the else branch and leaves 0.
                            if (Convert.ToDecimal(dr["fdl_pontoresto"]) < dPontos)
                            {
                                csql = "update fidelidade set fdl_pontoresto = 0 where fdl_cod = " + Convert.ToInt32(dr["fdl_cod"]).ToString() +
                                       " and fdl_empresa = " + Convert.ToInt32(dr["fdl_empresa"]).ToString() + " and cg1_cod = " + Convert.ToInt64(sParams[0]).ToString();

                                BaseModel.ExecutaQuery(csql);
                                Util.CriarLog("Atualizado pontos restantes da tabela fidelidade para 0, csql: " + csql, "ConsultasSG", "BaixaResgate");
                                // The remainder is reduced by the row value read before the
                                // update, which is the amount just cleared.
                                dPontos = dPontos - Convert.ToDecimal(dr["fdl_pontoresto"]);
                                Util.CriarLog("Pontos restantes: " + dPontos.ToString(), "FidelidadeSG", "BaixaResgate");
                            }
                            else
                            {
                                csql = "update fidelidade set fdl_pontoresto = fdl_pontoresto - " + Util.gVgPt(dPontos.ToString(), false) + " where fdl_cod = " + Convert.ToInt32(dr["fdl_cod"]).ToString() +
                                       " and fdl_empresa = " + Convert.ToInt32(dr["fdl_empresa"]).ToString() + " and cg1_cod = " + Convert.ToInt64(sParams[0]).ToString();

                                BaseModel.ExecutaQuery(csql);

                                Util.CriarLog("Atualizado pontos restantes da tabela fidelidade, csql: " + csql, "ConsultasSG", "BaixaResgate");

                                break;
                            }
                        }
                    }

                    if (dtFidelidade != null) dtFidelidade.Dispose();
                }
                Util.CriarLog("Finalizado rotina de Baixa de Resgate de Pontos", "FidelidadeSG", "BaixaResgate");

                data.Add("fdl_baixado", "1");
                return true;
            }
            catch (Exception e)
            {
                Util.CriarLog("Falha ao realizar Baixa de Resgate de Pontos csql: " + csql + " / Erro: " + e.Message + "/ Linha: " + e.StackTrace, "FidelidadeSG", "BaixaResgate", false, true);
                return false;
            }
        }

        /// <summary>
        /// Expects sParams as [0] customer code and [1] points to return. Returns the points, then
        /// deletes the customer's latest redemption header and items. Sets fdl_baixado to "1", or
        /// "0" when an exception is caught.
        /// </summary>
        public Boolean EstornoResgate(ConsultasSGController.DadosConsulta Consulta, ref Dictionary<string, object> data)
        {
            string csql = "";
            try
            {
                Util.CriarLog("Iniciando rotina de Estorno Resgate de Pontos", "FidelidadeSG", "EstornoResgate");

                DataRow dr = null;

                decimal dPontos = 0;
                decimal dPontosResgate = 0;

                String[] sParams = Convert.ToString(Consulta.ParametroConsulta).Split('|');

                int iTipoFidelidade = Convert.ToInt32(DBHelper.LerParametro("FIDELIDADE_TIPO", true));

                long lCodResgate = 0;
                long lCodEmpresa = 0;

                // When sParams[1] is not numeric, no balance changes, but the latest redemption is
                // still deleted below.
                if (iTipoFidelidade == 1 && Util.IsNumeric(sParams[1]))
                {
                    csql = "update cg1 set cg1_fdlpontos = cg1_fdlpontos + " + Util.gVgPt(sParams[1].ToString(), false) + " where cg1_cod = " + Convert.ToInt64(sParams[0]);
                    BaseModel.ExecutaQuery(csql);
                    Util.CriarLog("Pontos atualizados na tabela cg1, csql: " + csql, "FidelidadeSG", "EstornoResgate");
                }
                else if (iTipoFidelidade == 2 && Util.IsNumeric(sParams[1]))
                {
                    dPontosResgate = Convert.ToDecimal(sParams[1]);

                    // Only credits that have had points taken (fdl_pontos > fdl_pontoresto) can be
                    // refilled. Rows with the fewest remaining points come first, then by date and
                    // code.
                    csql = "select fdl_pontos, fdl_pontoresto,fdl_cod,fdl_empresa from fidelidade where fdl_ativo = 0  and";
                    csql += " cg1_cod = " + Convert.ToInt64(sParams[0]).ToString() + " and ";
                    csql += " fdl_pontos > fdl_pontoresto ";
                    csql += " order by fdl_pontoresto,fdl_data, fdl_cod ";

                    Util.CriarLog("Verificando pontos da tabela fidelidade, csql: " + csql, "FidelidadeSG", "EstornoResgate");

                    DataTable dtFidelidade = ExecutaQueryDT(csql);

                    if (dtFidelidade != null && dtFidelidade.Rows.Count > 0)
                    {
                        foreach (DataRow drFidelidade in dtFidelidade.Rows)
                        {
                            dr = drFidelidade;

                            // dPontos is how much this credit can take back without going above
                            // its original fdl_pontos.
                            dPontos = Convert.ToDecimal(dr["fdl_pontos"]) - Convert.ToDecimal(dr["fdl_pontoresto"]);
                            // For example, returning 150: row A (100 points, 0 left) has room for
                            // 100, which is added and leaves 50. Row B (80 points, 30 left) has
                            // room for 50, and 50 is not greater than 50, so 50 is added and the
                            // remainder reaches 0.
                            if (dPontosResgate > dPontos)
                            {
                                csql = "update fidelidade set fdl_pontoresto = fdl_pontoresto + " + Util.gVgPt(dPontos.ToString(), false) +
                                       " where fdl_cod = " + Convert.ToInt32(dr["fdl_cod"]) +
                                       " and fdl_empresa = " + Convert.ToInt32(dr["fdl_empresa"]) +
                                       " and cg1_cod = " + Convert.ToInt64(sParams[0]);
                                Util.CriarLog("Atualizando pontos de estorno da tabela fidelidade, csql: " + csql, "FidelidadeSG", "EstornoResgate");
                                BaseModel.ExecutaQuery(csql);
                            }
                            else
                            {
                                csql = "update fidelidade set fdl_pontoresto = fdl_pontoresto + " + Util.gVgPt(dPontosResgate.ToString(), false) +
                                       " where fdl_cod = " + Convert.ToInt32(dr["fdl_cod"]) +
                                       " and fdl_empresa = " + Convert.ToInt32(dr["fdl_empresa"]) +
                                       " and cg1_cod = " + Convert.ToInt64(sParams[0]);
                                Util.CriarLog("Atualizando pontos da tabela fidelidade, csql: " + csql, "FidelidadeSG", "EstornoResgate");
                                BaseModel.ExecutaQuery(csql);
                            }
                            // After the else branch the remainder is zero or negative, so the
                            // check below ends the loop.
                            dPontosResgate = dPontosResgate - dPontos;

                            if (dPontosResgate <= 0)
                            {
                                break;
                            }
                        }
                    }

                    if (dtFidelidade != null) dtFidelidade.Dispose();
                }

                // The latest redemption is the one with the highest codresgate for this customer.
                // The query uses LIMIT syntax.
                csql = "select codresgate, codempresa from fidelidade_resgate where cg1_cod = " + Convert.ToInt64(sParams[0]) + " order by codresgate desc limit 1";

                Util.CriarLog("Verificando registro de resgate, csql: " + csql, "FidelidadeSG", "EstornoResgate");

                DataTable dt = ExecutaQueryDT(csql);

                if (dt != null && dt.Rows.Count > 0)
                {
                    // The loop only leaves dr on the last, and here only, row.
                    foreach (DataRow drRes in dt.Rows)
                    {
                        dr = drRes;
                    }
                    lCodResgate = Convert.ToInt64(dr["codresgate"]);
                    lCodEmpresa = Convert.ToInt32(dr["codempresa"]);
                }
                if (dt != null) dt.Dispose();

                // When no redemption row was found, lCodResgate stays 0 and nothing is deleted.
                if (lCodResgate > 0)
                {
                    csql = "delete from fidelidade_resgate where codresgate = " + lCodResgate + " and codempresa = " + lCodEmpresa;
                    Util.CriarLog("Removendo registro de resgate da tabela fidelidade_resgate, csql: " + csql, "FidelidadeSG", "EstornoResgate");
                    BaseModel.ExecutaQuery(csql);

                    csql = "delete from fidelidade_resgateitens where codresgate = " + lCodResgate + " and codempresa = " + lCodEmpresa;
                    Util.CriarLog("Removendo registro de resgate da tabela fidelidade_resgateitens, csql: " + csql, "FidelidadeSG", "EstornoResgate");
                    BaseModel.ExecutaQuery(csql);
                }

                data.Add("fdl_baixado", "1");

                Util.CriarLog("Fim da rotina de Estorno Resgate", "FidelidadeSG", "EstornoResgate");

                return true;
            }
            catch (Exception e)
            {
                // The catch also writes fdl_baixado as "0", so the caller sees the failure in data
                // as well as in the return value.
                Util.CriarLog("Erro ao realizar Estorno de Resgate de Pontos, csql: " + csql + " / Erro: " + e.Message + " / Linha: " + e.StackTrace, "FidelidadeSG", "EstornoResgate", true);
                data.Add("fdl_baixado", "0");
                return false;
            }
        }

        /// <summary>
        /// Fills data with the last credit and its date, the last redemption and its date, the
        /// current balance, and the points expiring soon. Dates are formatted dd/MM/yyyy, and
        /// values stay 0 or empty when no row exists.
        /// </summary>
        public Boolean Extrato(ConsultasSGController.DadosConsulta Consulta, ref Dictionary<string, object> data)
        {
            try
            {
                DataRow dr = null;
                decimal dUltPontuacao = 0;
                decimal dPontosExpirar = 0;
                decimal dUltResgate = 0;
                decimal dPontosAtual = 0;

                var sUltPontuacaoData = "";
                var sUltResgateData = "";
                var sDataMin = "";

                String[] sParams = Convert.ToString(Consulta.ParametroConsulta).Split('|');

                int iTipoFidelidade = Convert.ToInt32(DBHelper.LerParametro("FIDELIDADE_TIPO", true));

                int iValidadePontos = Convert.ToInt32(DBHelper.LerParametro("FIDELIDADE_VALIDADE_PONTOS", true));

                if (iTipoFidelidade == 1)
                {
                    dPontosAtual = Convert.ToDecimal(DBHelper.LerNome("cg1", "cg1_cod = " + Convert.ToInt64(sParams[0]).ToString(), "cg1_fdlpontos", "N"));
                }
                else
                {
                    dPontosAtual = Convert.ToDecimal(DBHelper.LerNome("fidelidade", "cg1_cod = " + Convert.ToInt64(sParams[0]).ToString() + " and fdl_ativo = 0", "sum(fdl_pontoresto) as cg1_fdlpontos", "N", "cg1_fdlpontos"));
                }

                // The latest credit is the fidelidade row with the highest fdl_cod, whatever its
                // active flag.
                string csql = "select fdl_pontos, fdl_data from fidelidade where cg1_cod = " + Convert.ToInt64(sParams[0]).ToString() + " order by fdl_cod desc limit 1";
                DataTable dtUltPonto = ExecutaQueryDT(csql);
                if (dtUltPonto != null && dtUltPonto.Rows.Count > 0)
                {
                    foreach (DataRow drUltPonto in dtUltPonto.Rows)
                    {
                        dr = drUltPonto;
                    }
                    // The value is passed through Util.Moeda with 2 before it is reported.
                    dUltPontuacao = Util.Moeda(Convert.ToDecimal(dr["fdl_pontos"]), 2);
                    sUltPontuacaoData = Convert.ToDateTime(dr["fdl_data"]).ToString("dd/MM/yyyy");
                }
                if (dtUltPonto != null) dtUltPonto.Dispose();

                // sDataMin is today minus the validity in months. Convert.ToDateTime(DateTime.Now)
                // is just the current time.
                sDataMin = Convert.ToDateTime(DateTime.Now).AddMonths(-iValidadePontos).ToString("yyyy-MM-dd");

                // Only the per-credit model can report expiring points. It sums active rows dated
                // from sDataMin to 32 days after it, which are the credits that reach the validity
                // limit within about the next month. With a validity of 0, the window runs from
                // today to 32 days ahead.
                if (iTipoFidelidade == 2)
                {
                    csql = "select sum(fdl_pontoresto) as cg1_fdlpontos from fidelidade where cg1_cod = " + Convert.ToInt64(sParams[0]) +
                    " and fdl_ativo = 0 and fdl_data between '" + Convert.ToDateTime(sDataMin).ToString("yyyy-MM-dd") + "' and '" +
                    Convert.ToDateTime(sDataMin).AddDays(32).ToString("yyyy-MM-dd") + "'";

                    DataTable dtPtsExpirar = ExecutaQueryDT(csql);
                    if (dtPtsExpirar != null && dtPtsExpirar.Rows.Count > 0)
                    {
                        foreach (DataRow drUltPonto in dtPtsExpirar.Rows)
                        {
                            dr = drUltPonto;
                        }

                        // A sum over no rows does not come back as a number; unless the check
                        // passes, dPontosExpirar stays 0.
                        if (dr["cg1_fdlpontos"] != null && Util.IsNumeric(dr["cg1_fdlpontos"]))
                        {
                            dPontosExpirar = Util.Moeda(Convert.ToDecimal(dr["cg1_fdlpontos"]), 2);
                        }
                    }

                    if (dtPtsExpirar != null) dtPtsExpirar.Dispose();
                }

                // The last redemption is taken by date, with codresgate breaking ties within the
                // same day.
                csql = "select data, pontosresgate from fidelidade_resgate where cg1_cod = " + Convert.ToInt64(sParams[0]) + " order by data desc, codresgate desc limit 1";

                DataTable dtUltResgate = ExecutaQueryDT(csql);

                if (dtUltResgate != null && dtUltResgate.Rows.Count > 0)
                {
                    foreach (DataRow drUltResgate in dtUltResgate.Rows)
                    {
                        dr = drUltResgate;
                    }
                    dUltResgate = Util.Moeda(Convert.ToDecimal(dr["pontosresgate"]), 2);
                    sUltResgateData = Convert.ToDateTime(dr["data"]).ToString("dd/MM/yyyy");
                }
                if (dtUltResgate != null) dtUltResgate.Dispose();

                data.Add("fdl_ultpontuacao", dUltPontuacao.ToString());
                data.Add("fdl_ultpontuacaodata", sUltPontuacaoData.ToString());
                data.Add("fdl_ultresgate", dUltResgate.ToString());
                data.Add("fdl_ultresgatedata", sUltResgateData.ToString());
                data.Add("fdl_pontosatual", dPontosAtual.ToString());
                data.Add("fdl_pontosexpirar", dPontosExpirar.ToString());

                return true;
            }
            catch (Exception e)
            {
                // csql is declared inside the try block, so this message cannot include the last
                // SQL text as the other methods' logs do.
                Util.CriarLog("Erro ao realizar emissão do Extrato: " + e.Message + " / " + e.StackTrace, "FidelidadeSG", "Extrato", false, true);
                return false;
            }
        }
    }
}
