/*
 * Processing step 16 for one store. It selects records from the store's WS file table whose
 * cashier is registered with `cadecf.tipo = 3`, with `status_arq = 5` and `wscstat` 206, 539 or
 * 897. For each one, it looks for another record with the same day, cashier, series and rv and a
 * `status_arq` of 1 or 2. When one exists, it removes the record through Contingencia539 and
 * writes a divergence entry through ManutencaoRegistros marking success or failure. Errors on a
 * single record are logged and skipped; errors outside the loop are logged and rethrown.
 */
using System;
using System.Data;
using System.Linq;
using static DorveTo.Model.Enums;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;

namespace DorveTo.Model.Processamentos
{
    public class Contingencia539NaoRemovido
    {
        /// <summary>
        /// Rebuilt on each Executar call around that call's logger.
        /// </summary>
        ManutencaoRegistros _manutencaoRegistros;

        public void Executar(ProcessamentoDados procDados)
        {
            using (var logger = new EvneNex.Model.Logger("Processamento 16 - Contingencia539 Nao Removido", TipoLog.ProcessamentoWebService))
            {
                try
                {
                    string vsql = "";
                    Double vresult = 0;

                    _manutencaoRegistros = new ManutencaoRegistros(logger);

                    //Buscando registro com contingencia não atualizada
                    vsql = "select ws.id,ws.data,ws.NomeArq,ws.caixa,ws.rv,ws.num_nfce,ws.serie,ws.loja,ws.tipo_arq,ws.status_arq,ws.chaveNFe,ws.WsNProt_trans,ws.wscstat, ws.qtdrej, ws.vlrNFCe, ws.cod_mod from " + procDados.TabelaWSLinearArqs + " ws ";
                    vsql = vsql + "inner join cadecf on ws.loja = cadecf.filial and ws.caixa = cadecf.caixa ";
                    vsql = vsql + "WHERE ws.loja = " + procDados.Loja.ToString() + " ";
                    vsql = vsql + "and cadecf.tipo = 3 and ws.status_arq = 5 and ws.wscstat in(206,539,897)";

                    // The filter is appended right after the closing parenthesis with no space, so
                    // it must begin with its own space and connector, such as ' and ws.caixa = 2'.
                    if (procDados.filtros != null && procDados.filtros.csqlFiltroWS != "")
                    {
                        vsql = vsql + procDados.filtros.csqlFiltroWS;
                    }

                    DataTable WSArqs = BaseModel.ExecutaQueryDT(vsql);

                    if (WSArqs != null && WSArqs.Rows.Count > 0)
                    {

                        foreach (DataRow itemArq in WSArqs.Rows)
                        {
                            try
                            {
                                Contingencia539_Dados objCreditar = new Contingencia539_Dados();
                                objCreditar.loja = Convert.ToInt32(itemArq["loja"]);
                                objCreditar.caixa = Convert.ToInt32(itemArq["caixa"]);
                                // Only the day part of `data` is kept, so the lookup below matches
                                // records by calendar day.
                                objCreditar.data = Convert.ToDateTime(itemArq["data"]).ToString("yyyy-MM-dd");                            
                                objCreditar.serieAnterior = Convert.ToInt32(itemArq["serie"]);
                                objCreditar.numeroNFCeAnterior = Convert.ToInt64(itemArq["num_nfce"]);
                                objCreditar.rv = Convert.ToInt64(itemArq["rv"]);

                                vsql = "loja = " + objCreditar.loja.ToString() + " and data = '" + Convert.ToDateTime(objCreditar.data).ToString("yyyy-MM-dd") + "' ";
                                // Requiring status 1 or 2 excludes the current row, whose status
                                // is 5.
                                vsql = vsql + "and caixa = " + objCreditar.caixa.ToString() + " and serie = " + objCreditar.serieAnterior.ToString() + " and rv = " + objCreditar.rv.ToString() + " and status_arq in(1,2) ";

                                //Verificando se rv foi autorizado antes
                                vresult = Convert.ToDouble(DBHelper.LerNome(procDados.TabelaWSLinearArqs, vsql, "id", "N"));

                                // LerNome yields the id of a matching row, and any value above
                                // zero means another record exists.
                                if (vresult > 0)
                                {
                                    logger.CriarLog("Numeração será removida. Já existe outro registro autorizado ou cancelado com os mesmos dados, id: " + vresult.ToString(), false, false, false);

                                    // The log entry is removed first and its outcome is not
                                    // checked; only the WSLinearArqs removal decides which
                                    // divergence entry is written.
                                    Contingencia539.Remover_LogCFe(objCreditar, true);

                                    if (Contingencia539.Remover_WSLinearArqs(objCreditar, true))
                                    {
                                        // Flag 1 marks a successful removal, 16 is this step's
                                        // number and the empty text means no error. The store
                                        // comes from procDados, which equals the row's store
                                        // because the query filters on it.
                                        _manutencaoRegistros.InserirRegistroDivergencia(procDados, 1, Convert.ToInt32(procDados.Loja), Convert.ToInt32(itemArq["caixa"]), Convert.ToInt32(itemArq["serie"]), Convert.ToDateTime(itemArq["data"]), Convert.ToInt64(itemArq["num_nfce"]), itemArq["rv"].ToString(), 16, "", 0);
                                    }
                                    else
                                    {
                                        // Flag 0 with the error text records that the row stayed
                                        // in place.
                                        _manutencaoRegistros.InserirRegistroDivergencia(procDados, 0, Convert.ToInt32(procDados.Loja), Convert.ToInt32(itemArq["caixa"]), Convert.ToInt32(itemArq["serie"]), Convert.ToDateTime(itemArq["data"]), Convert.ToInt64(itemArq["num_nfce"]), itemArq["rv"].ToString(), 16, "Não foi possível remover da tabela WSLinearArqs", 0);
                                    }
                                }
                            }
                            catch (Exception ex) 
                            {
                                // Catching per row keeps one bad record from stopping the others.
                                logger.CriarLog("Ocorreu um erro ao processar o registro: " + ex.Message + " / " + ex.StackTrace, false, false, false);
                            }
                        }
                        WSArqs.Dispose();
                    }
                    else
                    {
                        // The message carries the final SQL, including any appended filter.
                        logger.CriarLog("Loja: " + procDados.Loja.ToString() + "/ Mês: " + procDados.datames.ToString("MM/yyyy") + " Nenhum registro com Contingencia539 Nao Removido na WSArqs csql = " + vsql, false, false, false);
                    }
                }
                catch (Exception ex) 
                {
                    logger.CriarLog("Erro no processamento de Contingencia539 Nao Removido: " + ex.Message + " / " + ex.StackTrace, false, false, false);

                    // Rethrows after logging so that the caller sees the whole step failed.
                    throw;
                }
            }
        }
    }
}
