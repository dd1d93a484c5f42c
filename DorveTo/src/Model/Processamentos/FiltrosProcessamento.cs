/*
 * Turns a dynamic request payload into a processing mode and a set of SQL WHERE fragments, storing
 * them on a WSFiltros model for the processing services. Retornar reads the mode and the filter
 * model from the payload and hands them to DadosFiltros. DadosFiltros runs the Atualizar_* helpers
 * in a fixed order: date, store, cash register, series, number, then the processing list. Every
 * helper appends " AND ..." clauses to strings passed by ref, so each fragment is empty or starts
 * with " AND " and goes after an existing condition. The "SemData" variants get every clause
 * except the date ones.
 */
using System;

namespace DorveTo.Model.Processamentos
{
    /// <summary>
    /// Classe estática para realizar filtros de processamentos
    /// </summary>
    public static class FiltrosProcessamento
    {
        /// <summary>
        /// Método que recebe objeto como parâmetro e trata com base nas informações contidas do mesmo, atualizando como necessário a model de filtros
        /// </summary>
        public static void Retornar(dynamic data, ref EvneNex.Model.WSFiltros filtros, ref EvneNex.Model.TipoExecProcessamento iTipoProc)
        {
            // Exceptions raised anywhere below, mostly from Convert calls on malformed payload
            // values, are rethrown unchanged.
            try
            {
                // The six fragments start empty and are only filled when the payload carries
                // filters. Otherwise empty strings are written to the model further down.
                string csqlFiltroWS = "";
                string csqlFiltroWSSemData = "";
                string csqlFiltroLogCFe = "";
                string csqlFiltroLogCFeSemData = "";
                string csqlFiltroLogFin = "";
                string csqlFiltroLogFinSemData = "";
                // Comma-joined list of requested processing types, used here only for logging.
                string Processamentos = "";

                // Default mode when the request carries no mode.
                iTipoProc = EvneNex.Model.TipoExecProcessamento.tpeExecutante;

                // A null payload leaves the default mode and the caller's filter object in place.
                // That object then just receives empty fragments.
                if (data != null)
                {
                    // The dynamic indexer and member access are resolved at runtime. Both the
                    // wrapper object and its nested filter object must be present for any SQL to
                    // be built.
                    if (data["dadosTX"] != null && data["dadosTX"].filtros != null)
                    {
                        // Reading the nested iTipoProc can fail at runtime, for example when the
                        // member is missing or not numeric. The catch then falls back to the
                        // top-level iTipoProc.
                        try
                        {
                            if (data["dadosTX"].iTipoProc != null)
                            {
                                // The number is converted to Int16 and cast to the enum without
                                // checking that it matches a defined member. A payload value of 2
                                // becomes enum value 2.
                                iTipoProc = (EvneNex.Model.TipoExecProcessamento)Convert.ToInt16(data["dadosTX"].iTipoProc);
                            }
                            else
                            {
                                // The nested mode takes precedence. The top-level key is consulted
                                // only when the nested one is null.
                                if (data["iTipoProc"] != null)
                                {
                                    iTipoProc = (EvneNex.Model.TipoExecProcessamento)Convert.ToInt16(data["iTipoProc"]);
                                }
                            }
                        }
                        catch (Exception)
                        {
                            // A failure converting this fallback value is not caught here and
                            // propagates out of Retornar.
                            if (data["iTipoProc"] != null)
                            {
                                iTipoProc = (EvneNex.Model.TipoExecProcessamento)Convert.ToInt16(data["iTipoProc"]);
                            }
                        }

                        // The caller's ref variable is replaced by the payload's filter object,
                        // converted to WSFiltros at runtime. Everything after this writes to that
                        // new object.
                        filtros = data["dadosTX"].filtros;

                        // DadosFiltros assigns tipoExecucao again and may change it, so this value
                        // can be overwritten.
                        filtros.tipoExecucao = iTipoProc;
                        // The strings are passed by ref and come back with the clauses appended.
                        // iTipoProc is passed by value, so a zero replaced inside DadosFiltros
                        // does not change the caller's iTipoProc.
                        DadosFiltros(
                            filtros, //Dados de filtro que deverão ser atualizados
                            iTipoProc, //Tipo de execução (se for retroativo ou não)
                            ref csqlFiltroWS, //Filtro Where da WS com Data
                            ref csqlFiltroWSSemData, //Filtro Where da WS sem Data
                            ref csqlFiltroLogCFe, //Filtro Where do Log CFe com Data
                            ref csqlFiltroLogCFeSemData, //Filtro Where do Log CFe sem Data
                            ref csqlFiltroLogFin, //Filtro Where do Log Fin com Data
                            ref csqlFiltroLogFinSemData, //Filtro Where do Log Fin sem Data
                            ref Processamentos);//Filtro para definir quais tipos de processamentos deverão ser executados
                    }
                    else if (data["iTipoProc"] != null)
                    {
                        // Mode-only request: the mode is taken, but no filter object is read, so
                        // every fragment stays empty.
                        iTipoProc = (EvneNex.Model.TipoExecProcessamento)Convert.ToInt16(data["iTipoProc"]);
                    }
                }

                //Preenchendo a model de filtros com as strings do mesmo para enviar para os serviços
                //de processamento
                filtros.csqlFiltroWS = csqlFiltroWS;
                // The fragments are assigned on every successful path. They overwrite whatever
                // values the filter object already had, even with empty strings.
                filtros.csqlFiltroLogCFe = csqlFiltroLogCFe;
                // This is the same store/register/series/number filter without a date clause, so
                // callers can query without restricting by date.
                filtros.csqlFiltroWSSemData = csqlFiltroWSSemData;
                filtros.csqlFiltroLogCFeSemData = csqlFiltroLogCFeSemData;
                // The Fin fragments only ever hold date and register clauses, since the store,
                // series and number helpers do not touch them.
                filtros.csqlFiltroLogFin = csqlFiltroLogFin;
                filtros.csqlFiltroLogFinSemData = csqlFiltroLogFinSemData;

                // Only non-empty fragments are logged, and the SemData variants are never logged.
                if (!string.IsNullOrEmpty(csqlFiltroWS))
                {
                    EvneNex.Util.CriarLog("FiltroWS: " + csqlFiltroWS, "FiltrosProcessamento", "Retornar");
                }
                if (!string.IsNullOrEmpty(csqlFiltroLogCFe))
                {
                    EvneNex.Util.CriarLog("FiltroLogCFe: " + csqlFiltroLogCFe, "FiltrosProcessamento", "Retornar");
                }
                if (!string.IsNullOrEmpty(csqlFiltroLogFin))
                {
                    EvneNex.Util.CriarLog("FiltroLogFin: " + csqlFiltroLogFin, "FiltrosProcessamento", "Retornar");
                }
                // Processamentos is logged here but is not stored on the model by this method.
                if (!string.IsNullOrEmpty(Processamentos))
                {
                    EvneNex.Util.CriarLog("Processamentos a serem executados: " + Processamentos, "FiltrosProcessamento", "Retornar");
                }
            }
            catch (Exception)
            {
                // A bare throw keeps the original stack trace, so callers see the Convert or
                // runtime binder exception as raised.
                throw;
            }
        }

        /// <summary>
        /// Método que retorna os dados de filtros para a opção do tipo de processamento selecionado
        /// </summary>
        private static void DadosFiltros(EvneNex.Model.WSFiltros filtros, EvneNex.Model.TipoExecProcessamento iTipoProc, ref string csqlFiltroWS, ref string csqlFiltroWSSemData, ref string csqlFiltroLogCFe, ref string csqlFiltroLogCFeSemData, ref string csqlFiltroLogFin, ref string csqlFiltroLogFinSemData, ref string Processamentos)
        {
            // Helpers run in a fixed order, so in every fragment that has a date clause it comes
            // first, then store, register, series and number. Reordering the calls changes the
            // clause order in the generated text but not its meaning.
            try
            {
                // The raw date strings are logged before parsing. A payload whose dates later fail
                // to convert still leaves a trace in the log.
                EvneNex.Util.CriarLog("Filtros - DataInicio: " + filtros.dataInicio + " / DataFim: " + filtros.dataFinal, "FiltrosProcessamento", "DadosFiltros");
                // A mode of zero is treated as unset and replaced with tpeExecutante, matching the
                // default Retornar applies.
                if (iTipoProc == 0)
                {
                    iTipoProc = EvneNex.Model.TipoExecProcessamento.tpeExecutante;
                }

                //Definindo o tipo de execução de processamento e preenche a model de filtros com o mesmo
                filtros.tipoExecucao = iTipoProc;

                //Atualizando data
                Atualizar_Data(filtros, ref csqlFiltroWS, ref csqlFiltroLogCFe, ref csqlFiltroLogFin);

                //Atualizando loja
                Atualizar_Loja(filtros, ref csqlFiltroWS, ref csqlFiltroWSSemData);

                //Atualizando caixa
                Atualizar_Caixa(filtros, ref csqlFiltroWS, ref csqlFiltroWSSemData, ref csqlFiltroLogCFe, ref csqlFiltroLogCFeSemData, ref csqlFiltroLogFin, ref csqlFiltroLogFinSemData);

                //Atualizando série
                Atualizar_Serie(filtros, ref csqlFiltroWS, ref csqlFiltroWSSemData, ref csqlFiltroLogCFe, ref csqlFiltroLogCFeSemData);

                //Atualizando numeração
                Atualizar_Numeracao(filtros, ref csqlFiltroWS, ref csqlFiltroWSSemData, ref csqlFiltroLogCFe, ref csqlFiltroLogCFeSemData);

                //Atualizando lista de processamentos
                Atualizar_ListaProcessamentos(filtros, ref Processamentos);
            }
            catch (Exception)
            {
                // Any parse failure in a helper leaves the ref strings partly built. Retornar then
                // rethrows before assigning them to the model.
                throw;
            }
        }

        /// <summary>
        /// Método para atualizar dados que deverão ser executados no processamento
        /// </summary>
        private static void Atualizar_ListaProcessamentos(EvneNex.Model.WSFiltros filtros, ref string Processamentos)
        {
            // Entries are concatenated in list order after whatever Processamentos already holds.
            // Retornar starts it as an empty string.
            try
            {
                // A null or empty list leaves Processamentos untouched, so nothing is logged for
                // it.
                if (filtros.listaProcessamentos != null)
                {
                    if (filtros.listaProcessamentos.Count > 0)
                    {

                        //Para cada um dos itens da model de lista, adicionar na string de Processamentos
                        for (int i = 0; i <= filtros.listaProcessamentos.Count - 1; i++)
                        {
                            //Se estiver no último registro da lista, tratar para não adicionar virgula no final (para n dar erro na sintaxe)
                            if (i >= (filtros.listaProcessamentos.Count - 1))
                            {
                                // The last entry gets no trailing comma. For entries 1, 2 and 3
                                // the result is "1,2,3". A single entry yields just that entry.
                                Processamentos = Processamentos + filtros.listaProcessamentos[i];
                            }
                            else//Caso esteja em processamento, adicionar virgula no final
                            {
                                Processamentos = Processamentos + filtros.listaProcessamentos[i] + ",";
                            }
                        }
                    }
                }

            }
            catch (Exception)
            {
                // Each item is concatenated through its ToString form. No trimming, quoting or
                // de-duplication is applied.
                throw;
            }
        }

        /// <summary>
        /// Método que atualiza caso seja informado dados para filtrar os dados da numeração inicial e final
        /// </summary>
        private static void Atualizar_Numeracao(EvneNex.Model.WSFiltros filtros, ref string csqlFiltroWS, ref string csqlFiltroWSSemData, ref string csqlFiltroLogCFe, ref string csqlFiltroLogCFeSemData)
        {
            // Only the WS and CFe fragments get number clauses. tipoConsulta 1 selects the rv
            // columns, and any other value selects ws.num_nfce and lc.num_cfe.
            try
            {
                // Convert.ToInt64 turns a null value into 0, so an absent or zero start number
                // adds no clause. A non-numeric value throws FormatException.
                if (Convert.ToInt64(filtros.numeroInicial) > 0)
                {
                    long numeroInicial = Convert.ToInt64(filtros.numeroInicial);
                    // The end number is only considered when a start number exists. An end number
                    // alone is ignored.
                    if (Convert.ToInt64(filtros.numeroFinal) > 0)
                    {
                        long numeroFinal = Convert.ToInt64(filtros.numeroFinal);
                        // Both bounds are inclusive. With start 100, end 200 and tipoConsulta 0,
                        // this appends " AND ws.num_nfce between 100 and 200". An end below the
                        // start is not swapped.
                        csqlFiltroWS = csqlFiltroWS + " AND " + (filtros.tipoConsulta == 1 ? "ws.rv" : "ws.num_nfce") + " between " + numeroInicial + " and " + numeroFinal;
                        csqlFiltroLogCFe = csqlFiltroLogCFe + " AND " + (filtros.tipoConsulta == 1 ? "lc.rv" : "lc.num_cfe") + " between " + numeroInicial + " and " + numeroFinal;
                        csqlFiltroWSSemData = csqlFiltroWSSemData + " AND " + (filtros.tipoConsulta == 1 ? "ws.rv" : "ws.num_nfce") + " between " + numeroInicial + " and " + numeroFinal;
                        csqlFiltroLogCFeSemData = csqlFiltroLogCFeSemData + " AND " + (filtros.tipoConsulta == 1 ? "lc.rv" : "lc.num_cfe") + " between " + numeroInicial + " and " + numeroFinal;
                    }
                    else
                    {
                        // Without a positive end number, a single number is matched. Start 100
                        // with tipoConsulta 1 gives " AND lc.rv = 100" on the CFe side.
                        csqlFiltroWS = csqlFiltroWS + " AND " + (filtros.tipoConsulta == 1 ? "ws.rv" : "ws.num_nfce") + " = " + numeroInicial;
                        csqlFiltroLogCFe = csqlFiltroLogCFe + " AND " + (filtros.tipoConsulta == 1 ? "lc.rv" : "lc.num_cfe") + " = " + numeroInicial;
                        csqlFiltroWSSemData = csqlFiltroWSSemData + " AND " + (filtros.tipoConsulta == 1 ? "ws.rv" : "ws.num_nfce") + " = " + numeroInicial;
                        csqlFiltroLogCFeSemData = csqlFiltroLogCFeSemData + " AND " + (filtros.tipoConsulta == 1 ? "lc.rv" : "lc.num_cfe") + " = " + numeroInicial;
                    }
                }
            }
            catch (Exception)
            {
                // Conversion errors propagate through DadosFiltros to the caller of Retornar.
                throw;
            }
        }

        /// <summary>
        /// Método que atualiza caso seja informado dados para filtrar os dados da série (podendo ser combinada)
        /// </summary>
        private static void Atualizar_Serie(EvneNex.Model.WSFiltros filtros, ref string csqlFiltroWS, ref string csqlFiltroWSSemData, ref string csqlFiltroLogCFe, ref string csqlFiltroLogCFeSemData)
        {
            // Series clauses go to the WS and CFe fragments only, with and without date. The Fin
            // fragments are never filtered by series.
            try
            {
                if (filtros.serie != null)
                {
                    // An empty list is treated the same as null, and no clause is added.
                    if (filtros.serie.Count > 0)
                    {
                        if (filtros.serie.Count > 1)
                        {//Se for combinado, utilizar a expressão IN
                            // With more than one series, an IN list is opened in all four
                            // fragments. The loop below fills the values and the closing
                            // parenthesis finishes it.
                            csqlFiltroWS = csqlFiltroWS + " AND ws.serie in(";
                            csqlFiltroLogCFe = csqlFiltroLogCFe + " AND lc.serie in(";
                            csqlFiltroWSSemData = csqlFiltroWSSemData + " AND ws.serie in(";
                            csqlFiltroLogCFeSemData = csqlFiltroLogCFeSemData + " AND lc.serie in(";

                            for (int i = 0; i <= (filtros.serie.Count - 1); i++)
                            {
                                // Every entry is converted to Int64 before being appended, so only
                                // numbers reach the SQL text. A non-numeric entry throws
                                // mid-build.
                                long serie = Convert.ToInt64(filtros.serie[i]);
                                // The last entry is written without a comma. Series 1, 2 and 3
                                // produce " AND ws.serie in(1,2,3)".
                                if (i >= (filtros.serie.Count - 1))
                                {
                                    csqlFiltroWS = csqlFiltroWS + serie;
                                    csqlFiltroLogCFe = csqlFiltroLogCFe + serie;
                                    csqlFiltroWSSemData = csqlFiltroWSSemData + serie;
                                    csqlFiltroLogCFeSemData = csqlFiltroLogCFeSemData + serie;
                                }
                                else
                                {
                                    csqlFiltroWS = csqlFiltroWS + serie + ",";
                                    csqlFiltroLogCFe = csqlFiltroLogCFe + serie + ",";
                                    csqlFiltroWSSemData = csqlFiltroWSSemData + serie + ",";
                                    csqlFiltroLogCFeSemData = csqlFiltroLogCFeSemData + serie + ",";
                                }
                            }

                            // The parenthesis is closed only after all entries are appended, so
                            // the four fragments stay balanced when the loop completes.
                            csqlFiltroWS = csqlFiltroWS + ")";
                            csqlFiltroLogCFe = csqlFiltroLogCFe + ")";
                            csqlFiltroWSSemData = csqlFiltroWSSemData + ")";
                            csqlFiltroLogCFeSemData = csqlFiltroLogCFeSemData + ")";
                        }
                        else
                        {
                            // A single series uses equality instead of IN. A series of 5 gives "
                            // AND lc.serie = 5".
                            long serie = Convert.ToInt64(filtros.serie[0]);
                            csqlFiltroWS = csqlFiltroWS + " AND ws.serie = " + serie;
                            csqlFiltroLogCFe = csqlFiltroLogCFe + " AND lc.serie = " + serie;
                            csqlFiltroWSSemData = csqlFiltroWSSemData + " AND ws.serie = " + serie;
                            csqlFiltroLogCFeSemData = csqlFiltroLogCFeSemData + " AND lc.serie = " + serie;
                        }
                    }
                }
            }
            catch (Exception)
            {
                // Exceptions are rethrown unchanged to DadosFiltros.
                throw;
            }
        }

        /// <summary>
        /// Método que atualiza caso seja informado dados para filtrar os dados da caixa (podendo ser combinada)
        /// </summary>
        private static void Atualizar_Caixa(EvneNex.Model.WSFiltros filtros, ref string csqlFiltroWS, ref string csqlFiltroWSSemData, ref string csqlFiltroLogCFe, ref string csqlFiltroLogCFeSemData, ref string csqlFiltroLogFin, ref string csqlFiltroLogFinSemData)
        {
            // The register filter is the only one applied to all six fragments, including both Fin
            // variants. It uses the ws, lc and lf column prefixes.
            try
            {
                if (filtros.caixa != null)
                {
                    // A null or empty register list adds nothing.
                    if (filtros.caixa.Count > 0)
                    {
                        if (filtros.caixa.Count > 1)
                        {
                            // For several registers, an IN clause is opened in all six fragments.
                            // The loop appends each value and the closing parenthesis follows it.
                            csqlFiltroWS = csqlFiltroWS + " AND ws.caixa in(";
                            csqlFiltroLogCFe = csqlFiltroLogCFe + " AND lc.caixa in(";
                            csqlFiltroLogFin = csqlFiltroLogFin + " AND lf.caixa in(";
                            csqlFiltroWSSemData = csqlFiltroWSSemData + " AND ws.caixa in(";
                            csqlFiltroLogCFeSemData = csqlFiltroLogCFeSemData + " AND lc.caixa in(";
                            csqlFiltroLogFinSemData = csqlFiltroLogFinSemData + " AND lf.caixa in(";

                            for (int i = 0; i <= (filtros.caixa.Count - 1); i++)
                            {
                                // Each register value is converted to Int64. Registers 3 and 4
                                // produce " AND lf.caixa in(3,4)" in the Fin fragments.
                                long caixa = Convert.ToInt64(filtros.caixa[i]);
                                if (i >= (filtros.caixa.Count - 1))
                                {
                                    csqlFiltroWS = csqlFiltroWS + caixa;
                                    csqlFiltroLogCFe = csqlFiltroLogCFe + caixa;
                                    csqlFiltroLogFin = csqlFiltroLogFin + caixa;
                                    csqlFiltroWSSemData = csqlFiltroWSSemData + caixa;
                                    csqlFiltroLogCFeSemData = csqlFiltroLogCFeSemData + caixa;
                                    csqlFiltroLogFinSemData = csqlFiltroLogFinSemData + caixa;
                                }
                                else
                                {
                                    csqlFiltroWS = csqlFiltroWS + caixa + ",";
                                    csqlFiltroLogCFe = csqlFiltroLogCFe + caixa + ",";
                                    csqlFiltroLogFin = csqlFiltroLogFin + caixa + ",";
                                    csqlFiltroWSSemData = csqlFiltroWSSemData + caixa + ",";
                                    csqlFiltroLogCFeSemData = csqlFiltroLogCFeSemData + caixa + ",";
                                    csqlFiltroLogFinSemData = csqlFiltroLogFinSemData + caixa + ",";
                                }
                            }

                            // All six fragments are closed only after the loop ends, so each one
                            // ends with a complete IN list.
                            csqlFiltroWS = csqlFiltroWS + ")";
                            csqlFiltroLogCFe = csqlFiltroLogCFe + ")";
                            csqlFiltroLogFin = csqlFiltroLogFin + ")";
                            csqlFiltroWSSemData = csqlFiltroWSSemData + ")";
                            csqlFiltroLogCFeSemData = csqlFiltroLogCFeSemData + ")";
                            csqlFiltroLogFinSemData = csqlFiltroLogFinSemData + ")";
                        }
                        else
                        {
                            // A single register yields an equality clause. Register 3 gives " AND
                            // ws.caixa = 3" and the matching lc and lf clauses.
                            long caixa = Convert.ToInt64(filtros.caixa[0]);
                            csqlFiltroWS = csqlFiltroWS + " AND ws.caixa = " + caixa;
                            csqlFiltroLogCFe = csqlFiltroLogCFe + " AND lc.caixa = " + caixa;
                            csqlFiltroLogFin = csqlFiltroLogFin + " AND lf.caixa = " + caixa;
                            csqlFiltroWSSemData = csqlFiltroWSSemData + " AND ws.caixa = " + caixa;
                            csqlFiltroLogCFeSemData = csqlFiltroLogCFeSemData + " AND lc.caixa = " + caixa;
                            csqlFiltroLogFinSemData = csqlFiltroLogFinSemData + " AND lf.caixa = " + caixa;
                        }
                    }
                }
            }
            catch (Exception)
            {
                // A conversion failure leaves the six strings partly built. Retornar rethrows
                // before storing them.
                throw;
            }
        }

        /// <summary>
        /// Método que atualiza caso seja informado dados para filtrar os dados de loja
        /// </summary>
        private static void Atualizar_Loja(EvneNex.Model.WSFiltros filtros, ref string csqlFiltroWS, ref string csqlFiltroWSSemData)
        {
            // The store filter applies only to the WS fragments, with and without date. The CFe
            // and Fin fragments are never filtered by store.
            try
            {
                // A null or empty store string adds no clause. A value such as "07" is converted
                // to Int32 and appended as " AND ws.loja = 7", while a non-numeric value throws.
                if (!string.IsNullOrEmpty(filtros.loja))
                {
                    csqlFiltroWS = csqlFiltroWS + " AND ws.loja = " + Convert.ToInt32(filtros.loja);
                    csqlFiltroWSSemData = csqlFiltroWSSemData + " AND ws.loja = " + Convert.ToInt32(filtros.loja);
                }
            }
            catch (Exception)
            {
                // Exceptions are rethrown unchanged to DadosFiltros.
                throw;
            }
        }

        /// <summary>
        /// Método que atualiza caso seja informado dados para filtrar os dados de data inicial e final
        /// </summary>
        private static void Atualizar_Data(EvneNex.Model.WSFiltros filtros, ref string csqlFiltroWS, ref string csqlFiltroLogCFe, ref string csqlFiltroLogFin)
        {
            // Only the date-bearing fragments are touched here, which is the sole difference
            // between each fragment and its SemData counterpart.
            try
            {
                // Both dates must be given. If either is null or empty, no date clause is added at
                // all, even when the other is present.
                if (!String.IsNullOrEmpty(filtros.dataInicio) && !String.IsNullOrEmpty(filtros.dataFinal))
                {
                    // Parsing follows the current culture's rules for Convert.ToDateTime. An
                    // unparseable string throws FormatException.
                    DateTime dataInicio = Convert.ToDateTime(filtros.dataInicio);
                    DateTime dataFinal = Convert.ToDateTime(filtros.dataFinal);
                    // Equality compares full DateTime values including time of day. Two values on
                    // the same day with different times take the range branch below.
                    if (dataInicio == dataFinal)
                    {
                        // With equal dates, one equality clause per fragment is written, using the
                        // yyyy-MM-dd form. The CFe log filters on lc.dt_doc, while WS and Fin
                        // filter on their data columns.
                        csqlFiltroWS = csqlFiltroWS + " AND ws.data = '" + dataInicio.ToString("yyyy-MM-dd") + "'";
                        csqlFiltroLogCFe = csqlFiltroLogCFe + " AND lc.dt_doc = '" + dataInicio.ToString("yyyy-MM-dd") + "'";
                        csqlFiltroLogFin = csqlFiltroLogFin + " AND lf.data = '" + dataInicio.ToString("yyyy-MM-dd") + "'";
                    }
                    else
                    {
                        // Both bounds are inclusive and use only the date part. A start after the
                        // end is not swapped, so the range then matches no rows.
                        csqlFiltroWS = csqlFiltroWS + " AND ws.data >= '" + dataInicio.ToString("yyyy-MM-dd") + "' and ws.data <= '" + dataFinal.ToString("yyyy-MM-dd") + "'";
                        csqlFiltroLogCFe = csqlFiltroLogCFe + " AND lc.dt_doc >= '" + dataInicio.ToString("yyyy-MM-dd") + "' and lc.dt_doc <= '" + dataFinal.ToString("yyyy-MM-dd") + "'";
                        csqlFiltroLogFin = csqlFiltroLogFin + " AND lf.data >= '" + dataInicio.ToString("yyyy-MM-dd") + "' and lf.data <= '" + dataFinal.ToString("yyyy-MM-dd") + "'";
                    }
                }
            }
            catch (Exception)
            {
                // Date parse failures reach the caller of Retornar unchanged.
                throw;
            }
        }
    }
}
