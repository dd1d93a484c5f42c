/*
 * Answers cash-register (PDV) requests by reading the request type from DadosConsulta.TipoArquivo
 * and sending it to a handler that writes its results into the caller's dictionary, passed by ref.
 * ProcessarConsultaSG is the entry point: it reads the store number, prepares the contingency
 * folder, logs the request, dispatches, and then logs the filled dictionary. The status, log and
 * date/time handlers live in this class. The other request types go to fidelity, return,
 * container, integration, NFC-e monitor and contingency classes. The status handler writes a
 * heartbeat row and updates the shared static clsGeral.TemporizadorContigenciaPDV. ConsultaPedido
 * is a separate static query that fills instances of this class with open orders.
 */
using VelleTo;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.NetworkInformation;
using System.Reflection;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;
using DorveTo.Controllers;
using DorveTo.Model.ConsultasDorvaTro;
using DorveTo.Model.Integracoes;
using EvneNex;
using EvneNex.DB;
using EvneNex.Entities.Validacoes.Restricoes;
using EvneNex.Model;
using EvneNex.Services;
using DorveTo.Model.Processamentos;
using System.Data;
using DadosConsulta = DorveTo.Controllers.ConsultasSGController.DadosConsulta;

namespace DorveTo.Model
{
    /// <summary>
    /// Each instance is one row of the open-order query in ConsultaPedido, and the DataMember names
    /// match the SQL column aliases.
    /// </summary>
    public class ConsultasSG : BaseModel
    {
        #region Propriedades

        /// <summary>
        /// Holds the display code chosen in SQL: pv1_dav if it is not zero, else pv1_prevenda if it
        /// is not zero, else pv1_cod. For example dav=0, prevenda=57, cod=900 gives 57.
        /// </summary>
        [DataMember(Name = "pv1_cod")]
        public Int32 pv1_cod
        {
            get;
            set;
        }

        [DataMember(Name = "pv1_prevenda")]
        public Int32 pv1_prevenda
        {
            get;
            set;
        }

        [DataMember(Name = "pv1_dav")]
        public Int32 pv1_dav
        {
            get;
            set;
        }

        /// <summary>
        /// The order date is read with GetString, so the column must come back from the query as
        /// text.
        /// </summary>
        [DataMember(Name = "pv1_data")]
        public String pv1_data
        {
            get;
            set;
        }

        /// <summary>
        /// A label derived in SQL from which of dav and prevenda are set, or else from pv1_tipo.
        /// </summary>
        [DataMember(Name = "tipo")]
        public String tipo
        {
            get;
            set;
        }

        /// <summary>
        /// Customer name followed by an optional "(code - id) " suffix built in the SQL subquery.
        /// </summary>
        [DataMember(Name = "cliente")]
        public String cliente
        {
            get;
            set;
        }

        [DataMember(Name = "pv1_dtentrega")]
        public String pv1_dtentrega
        {
            get;
            set;
        }

        [DataMember(Name = "pv1_total")]
        public Decimal pv1_total
        {
            get;
            set;
        }

        [DataMember(Name = "fn4_desc")]
        public String fn4_desc
        {
            get;
            set;
        }

        [DataMember(Name = "pv1_obs")]
        public String pv1_obs
        {
            get;
            set;
        }

        private VelleTo.clsNFCe clsNFCe;
        private dynamic clsDT;

        #endregion


        /// <summary>
        /// Returns false only if adding fails, for example when the dictionary already holds a
        /// "Log" key, because Dictionary.Add throws on a duplicate key.
        /// </summary>
        public bool WSLinearLog(DadosConsulta Consulta, ref Dictionary<string, object> data)
        {
            try
            {
                data.Add("Log", clsGeral.RetornarLog());
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Records the register's heartbeat in wslinear_cxlive and reports status flags. MySQL
        /// REPLACE deletes any row that conflicts on a unique key before inserting, so each
        /// register keeps one current row as long as such a key exists. ParametroConsulta "1" also
        /// turns on the DNS check and the DLL version report.
        /// </summary>
        public bool WSLinearStatusOperacional(DadosConsulta Consulta, ref Dictionary<string, object> data)
        {
            string csql = "";
            try
            {
                // The environment value is read from the parametro table and converted to Int16. A
                // missing or non-numeric value throws here and the catch returns false.
                VelleTo.clsNFCe clsNFCe_ = new VelleTo.clsNFCe(new SefazService(Convert.ToInt16(DBHelper.LerNome("parametro", "pr_chave = 'PDV_NFCE_TIPO_AMBIENTE'", "pr_valor")), 65));

                bool blninternet = false;

                // The connectivity check resolves a host name, so it can be slow. It runs only
                // when asked for, and otherwise "internet" is reported as "false".
                if (Convert.ToString(Consulta.ParametroConsulta) == "1")
                {
                    blninternet = IsConectedToHost(new Uri("http://www.google.com"));
                }
                
                // An empty date becomes the bare SQL keyword null, and any other value becomes a
                // quoted formatted date, so the quotes must not be added again below.
                var dataVersaoDriveDll = string.IsNullOrEmpty(Consulta.dataVersaoDriveDll) ? "null" : "'" + Util.FormataData(Convert.ToDateTime(Consulta.dataVersaoDriveDll), 0) + "'";

                csql = @"replace into wslinear_cxlive (caixa, loja, datahora, IpCaixa, ver_driverdll, dt_driverdll, dt_contigenciaAuto)";
                // Caixa and Loja are converted to Int32 before formatting, so non-numeric input
                // throws here and never reaches the SQL text. The string values pass through
                // EscaparSql.
                csql += string.Format(" values ({0},{1},CURRENT_TIMESTAMP()" + ",'{2}'", Convert.ToInt32(Consulta.Caixa), Convert.ToInt32(Consulta.Loja), EscaparSql(Consulta.IpCaixa));
                csql += @", '" + EscaparSql(Consulta.versaoDriveDll) + "', " + dataVersaoDriveDll + ", '" + EscaparSql(Consulta.dataContigenciaAuto) + "')";

                ExecutaQuery(csql);
                // The shared timer is updated only after the insert succeeds. If ExecutaQuery
                // throws, the previous value stays.
                clsGeral.TemporizadorContigenciaPDV = Consulta.dataContigenciaAuto;

                data.Add("status", "OK");
                if (Convert.ToString(Consulta.ParametroConsulta) == "1")
                {
                    data.Add("internet", blninternet.ToString());
                    data.Add("VersaoVelleTo", clsNFCe_.VersaoDLL());
                }
                else
                {
                    data.Add("internet", "false");
                    data.Add("VersaoVelleTo", "");
                }

                data.Add("CONTPEND_EXEC", MonitorNFCe.bTrExec);
                data.Add("CONTAUTO_HABILITADO", clsGeral.ForcarCont_Temporario);
                data.Add("CONTAUTO_TIME", clsGeral.TempororizadorContingencia.ToString());

                // The restriction flag and the restriction details are both looked up with the
                // same store code.
                bool blnRestricao = Restricoes.EmpresaIsBlock(Convert.ToInt32(Consulta.Loja));
                data.Add("PossuiRestricao", blnRestricao);
                data.Add("CONTAUTOPDV_TIME", clsGeral.TemporizadorContigenciaPDV);

                //Restricoes
                data.Add("Restricoes", Restricoes.LocalizarPorCodigo(Convert.ToInt32(Consulta.Loja)));

                clsNFCe_ = null;

                return true;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro ao Executar WS_STATUSOPERACIONAL: " + ex.Message + " / " + ex.StackTrace + " / csql = " + csql, "ConsultasSG", "WSLinearStatusOperacional", false, false, false, false);
                return false;
            }
        }

        /// <summary>
        /// ParametroConsulta "1" uses network time and "2" uses the database clock. Any other value
        /// adds no keys and still returns true.
        /// </summary>
        public bool WSLinearDataHoraServidor(DadosConsulta Consulta, ref Dictionary<string, object> data)
        {
            var clsDateTime = new VelleTo.clsDateTime();
            var dtserv = new DateTime();
            DataTable dtOferta;
            DataRow dr = null;

            try
            {
                if (Convert.ToString(Consulta.ParametroConsulta) == "1")
                {
                    try
                    {
                        // Any failure is rethrown to the outer catch, which logs it and fills
                        // empty values.
                        dtserv = clsDateTime.GetNetworkTime();
                    }
                    catch (Exception)
                    {
                        throw;
                    }

                    // A network time before 2020 is treated as invalid and replaced by the local
                    // clock. The else branch below is reached only when the local clock is also
                    // before 2020.
                    if (dtserv.Year < 2020)
                        dtserv = DateTime.Now;

                    if (dtserv.Year >= 2020)
                    {
                        data.Add("data", dtserv.Date.ToString("dd/MM/yyyy"));
                        // "hora" is not zero-padded, so 09:05:07 becomes "9:5:7". "datetime" uses
                        // HH:mm:ss instead.
                        data.Add("hora", dtserv.Hour.ToString() + ":" + dtserv.Minute.ToString() + ":" + dtserv.Second.ToString());
                        data.Add("datetime", dtserv.ToString("dd/MM/yyyy HH:mm:ss"));
                    }
                    else
                    {
                        data.Add("data", "");
                        data.Add("hora", "");
                        data.Add("datetime", "");
                        return false;
                    }
                }

                if (Convert.ToString(Consulta.ParametroConsulta) == "2")
                {
                    dtOferta = ExecutaQueryDT("select CURRENT_DATE() as dataserv, CURRENT_TIME() as horaserv");

                    if (dtOferta != null && dtOferta.Rows.Count > 0)
                    {
                        // The loop leaves dr on the last row. The query returns a single row, so
                        // this is the only row.
                        foreach (DataRow dr1 in dtOferta.Rows)
                        {
                            dr = dr1;
                        }

                        // ToShortDateString follows the current culture, unlike the fixed
                        // dd/MM/yyyy format of the "1" branch.
                        data.Add("data", Convert.ToDateTime(dr["dataserv"]).ToShortDateString());
                        data.Add("hora", dr["horaserv"].ToString());
                        data.Add("datetime", Convert.ToDateTime(dr["dataserv"]).ToShortDateString() + " " + dr["horaserv"].ToString());
                    }
                    else
                    {
                        data.Add("data", "");
                        data.Add("hora", "");
                        data.Add("datetime", "");
                        return false;
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                Util.CriarLog(ex.Message + ex.StackTrace, "ConsultasSG", "WSLinearDataHoraServidor", false, true, false, false);
                data.Add("data", "");
                data.Add("hora", "");
                data.Add("datetime", "");
                return false;
            }
        }
        /// <summary>
        /// Only checks that the host name resolves through DNS, and opens no connection. Only
        /// SocketException is caught, so other exceptions reach the caller.
        /// </summary>
        public static bool IsConectedToHost(Uri uri)
        {
            try
            {
                Dns.GetHostEntry(uri.Host);
                return true;
            }
            catch (System.Net.Sockets.SocketException)
            {
                return false;
            }
        }

        public bool ProcessarConsultaSG(DadosConsulta Consulta, ref Dictionary<string, object> data)
        {
            try
            {
                // A non-numeric Loja throws here, before any logging or dispatch, and the method
                // returns false.
                int loja = Convert.ToInt32(Consulta.Loja);

                ArquivoIni Conf_INI = new ArquivoIni(clsGeralBM.RetornaDiretorioBaseINI() + "velrivel.ini");
                // A failure to get the contingency folder is logged but does not stop the request.
                try
                {
                    Util.GetPathPastaCONT();
                }
                catch (Exception ex)
                {
                    Util.CriarLog(ex.Message + " / Linha: " + ex.StackTrace, "ConsultaSG", "ProcessarConsultaSG", false, true, false, false);
                };
                clsGeralBM.RetornaDiretorioBase();

                // WS_LOGS and WS_STATUSOPERACIONAL are left out of both the request log and the
                // response log.
                if (Consulta.TipoArquivo != "WS_LOGS" && Consulta.TipoArquivo != "WS_STATUSOPERACIONAL")
                {
                    Util.CriarLog("ConsultaSG: " + Consulta.TipoArquivo + " || Caixa: " + Consulta.Caixa + " || Filial " + Consulta.Loja, "", "", false, false, false, true);
                    Util.CriarLog("Parametros da Consulta: " + Consulta.ParametroConsulta, "", "", false, false, false, true);
                }

                //START IMPLEMNTAÇÃO CONSULTAS
                switch (Consulta.TipoArquivo)
                {
                    case "SG_VALIDARDADOSPDV":
                        DorveTo.ValidacaoPDV.clsValidarPDV clsValidarPDV = new DorveTo.ValidacaoPDV.clsValidarPDV();

                        // ParametroConsulta carries a JSON object that is deserialized into
                        // clsDadosPDV.
                        string json = Convert.ToString(Consulta.ParametroConsulta);
                        DorveTo.ValidacaoPDV.clsDadosPDV dadosPDV = JsonConvert.DeserializeObject<DorveTo.ValidacaoPDV.clsDadosPDV>(json);

                        clsValidarPDV.ValidarDadosPDV(dadosPDV, ref data, Consulta);

                        break;
                    //Integrações Bonds
                    case "INTEGRACAO_BONDS":
                        IntegracoesSG integracoes = new IntegracoesSG();

                        // The raw ParametroConsulta string is forwarded together with the register
                        // IP, store and register number.
                        integracoes.EnviaRequisicaoPOST(Convert.ToString(Consulta.ParametroConsulta), ref data, Consulta.IpCaixa, Convert.ToInt32(Consulta.Loja), Consulta.Caixa);
                        
                        break;
                    case "SG_FIDELIDADE_CONSULTARESGATE":
                        #region RESGATE

                        FidelidadeSG clsFidelidadeSG = new FidelidadeSG();
                        clsFidelidadeSG.ConsultaResgate(Consulta, ref data);

                        #endregion
                        break;
                    case "SG_FIDELIDADE_BAIXARESGATE":
                        #region BAIXA RESGATE

                        FidelidadeSG clsFidelidadeSGA = new FidelidadeSG();
                        clsFidelidadeSGA.BaixaResgate(Consulta, ref data);

                        #endregion
                        break;
                    case "SG_FIDELIDADE_ESTORNORESGATE":
                        #region ESTORNO RESGATE

                        FidelidadeSG clsFidelidadeSGB = new FidelidadeSG();
                        clsFidelidadeSGB.EstornoResgate(Consulta, ref data);

                        #endregion
                        break;
                    case "SG_FIDELIDADE_EXTRATO":
                        #region EXTRATO RESGATE

                        FidelidadeSG clsFidelidadeSGC = new FidelidadeSG();
                        clsFidelidadeSGC.Extrato(Consulta, ref data);

                        #endregion
                        break;
                    case "SG_DEVOLUCAO":
                        DevolucaoProdutoSG clsDevolucaoSG = new DevolucaoProdutoSG();
                        // The response comes back under "Resposta". ParametroConsulta must be
                        // numeric here, or the conversion throws and the method returns false.
                        data.Add("Resposta", clsDevolucaoSG.Controle_DevolucaoProduto("", Convert.ToInt32(Consulta.ParametroConsulta), Convert.ToInt32(Consulta.Loja)));

                        break;

                    case "SG_VASILHAME":
                        VasilhameSG clsVasilhameSG = new VasilhameSG();
                        clsVasilhameSG.WSLinearControle_Vasilhame(Consulta, ref data);

                        break;
                    case "WS_STATUSOPERACIONAL":
                        // Handler return values are ignored. The dispatcher returns true whenever
                        // no exception escapes, and an unknown TipoArquivo leaves data unchanged
                        // and also returns true.
                        WSLinearStatusOperacional(Consulta, ref data);

                        break;
                    case "WS_LOGS":
                        WSLinearLog(Consulta, ref data);

                        break;
                    case "WS_DATAHORA":
                        WSLinearDataHoraServidor(Consulta, ref data);

                        break;
                    case "WS_RECRIAR_XML_PEND_FALTANTE":
                        MonitorNFCe.Recriar_XMLPendente_Faltante_Lote(Consulta, ref data);

                        break;
                    case "WS_RECRIAR_XML_INUT_FALTANTE":
                        MonitorNFCe.Recriar_XMLInutilizado_Faltante_Lote(Consulta, ref data);

                        break;

                    case "WS_RECRIAR_XML_TRIBUTACAO":
                        MonitorNFCe.Recriar_XML_Tributacao_Lote(Consulta, ref data);

                        break;

                    case "PROCESSAMENTO_539DADOSREMOVER":
                        Contingencia539.Remover(Consulta, ref data);

                        break;

                }
                //END IMPLEMNTAÇÃO CONSULTAS

                if (Consulta.TipoArquivo != "WS_LOGS" && Consulta.TipoArquivo != "WS_STATUSOPERACIONAL")
                    Util.CriarLog("Retorno(" + Consulta.TipoArquivo + "): " + JsonConvert.SerializeObject(data), "", "", false, false, false, true);

                return true;
            }
            catch (Exception ex)
            {
                Util.CriarLog(ex.Message + " / Linha: " + ex.StackTrace, "ConsultaSG", "ProcessarConsultaSG", false, true, false, false);
                return false;
            }
        }

        /// <summary>
        /// Returns the open orders of one store dated on or after ddata, leaving out pv1_tipo 1. It
        /// returns an empty list when no rows match and null on any error, so callers must tell
        /// these apart.
        /// </summary>
        public static List<ConsultasSG> ConsultaPedido(int filial = 0, string ddata = "", List<TitulosCliente> lstTitulos = null)
        {
            try
            {
                List<ConsultasSG> lstPlanos = new List<ConsultasSG>();

                #region Sql

                string csql = @"select IF(pv1.pv1_dav <> 0, pv1_dav, if(pv1_prevenda <> 0, pv1_prevenda, pv1_cod)) AS pv1_cod, pv1_prevenda, pv1_dav, pv1.pv1_data, pv1.pv1_total, fn4.fn4_desc, pv1.pv1_obs, ";
                // For example dav=12 and prevenda=0 gives 'DAV', and dav=0 with prevenda=5 gives
                // 'PRE.V'. When both are set or both are zero, pv1_tipo decides: 2 gives 'CA', 3
                // gives 'BO', and other values give 'PV'.
                csql += "IF (pv1.pv1_dav <> 0 AND pv1.pv1_prevenda = 0, 'DAV', IF (pv1.pv1_prevenda <> 0 AND pv1.pv1_dav = 0, 'PRE.V', IF (pv1.pv1_tipo = 1, 'OR', IF (pv1.pv1_tipo = 2, 'CA', IF (pv1.pv1_tipo = 3, 'BO', 'PV'))))) AS tipo, ";
                // LPAD(7,3,0) gives "007", so name "ANA" with emp_id "X" becomes "ANA (007 - X) ".
                // With no matching empresa the CONCAT is NULL, COALESCE turns it into '', and the
                // result is "ANA ".
                csql += "(SELECT CONCAT(c.cg1_nome,' ', COALESCE(CONCAT('(', LPAD(e.emp_codigo,3,0),(CASE WHEN e.emp_id='' THEN '' ELSE CONCAT(' - ', e.emp_id) END),') '),'')) FROM cg1 c LEFT OUTER JOIN empresa e ON c.cg1_cgc = e.emp_cgc WHERE c.cg1_cod = cg1.cg1_cod LIMIT 1) AS cliente, pv1.pv1_dtentrega ";
                csql += "FROM pv1 INNER JOIN cg1 ON pv1.cg1_cod = cg1.cg1_cod INNER JOIN fn4 ON pv1.fn4_cod = fn4.fn4_cod ";
                // filial is an int and is placed in the SQL as is. ddata is escaped and compared
                // to pv1_data as a string.
                csql += "WHERE pv1_status = 'Aberto' AND pv1_data >='" + EscaparSql(ddata) + "' AND pv1_empresa = " + filial.ToString() + " AND pv1.pv1_tipo <> 1 ";
                csql += "ORDER BY pv1.pv1_cod, pv1.pv1_empresa";

                #endregion
                
                // Both the connection and the reader are disposed by using, even when a row read
                // throws.
                using (var connection = DBHelper.ConexaoBD(BancoConexao.WSLinear))
                {
                    using (var drplaca = DBHelper.RecuperaReader(csql, connection, -1))
                    {
                        if (DBHelper.HasRow(drplaca))
                        {
                            while (drplaca.Read())
                            {
                                ConsultasSG planosext = new ConsultasSG();

                                planosext.pv1_cod = drplaca.GetInt32((drplaca.GetOrdinal("pv1_cod")));
                                planosext.pv1_prevenda = drplaca.GetInt32((drplaca.GetOrdinal("pv1_prevenda")));
                                planosext.pv1_dav = drplaca.GetInt32((drplaca.GetOrdinal("pv1_dav")));
                                // A NULL in any column read with GetString throws, which sends
                                // control to the catch, and the method returns null.
                                planosext.pv1_data = drplaca.GetString((drplaca.GetOrdinal("pv1_data")));
                                planosext.pv1_dtentrega = drplaca.GetString((drplaca.GetOrdinal("pv1_dtentrega")));
                                planosext.tipo = drplaca.GetString((drplaca.GetOrdinal("tipo")));
                                planosext.cliente = drplaca.GetString((drplaca.GetOrdinal("cliente")));
                                planosext.pv1_total = drplaca.GetDecimal((drplaca.GetOrdinal("pv1_total")));
                                planosext.pv1_obs = drplaca.GetString((drplaca.GetOrdinal("pv1_obs")));
                                planosext.fn4_desc = drplaca.GetString((drplaca.GetOrdinal("fn4_desc")));
                                
                                // The object is added before AlimentaValoresCorrentes runs. The
                                // list holds a reference, so that call's changes are still visible
                                // in the returned list.
                                lstPlanos.Add(planosext);
                                planosext.AlimentaValoresCorrentes(drplaca);
                            }
                        }
                        
                        // The full result list is serialized into the log, including when it is
                        // empty.
                        Util.CriarLog("Consulta de Pedidos PDV - Data inicial/Filial: (" + ddata + " / " + filial.ToString() + "): " + JsonConvert.SerializeObject(lstPlanos), "", "", false, false, false, true);
                    }
                }

                return lstPlanos;
            }
            catch (Exception ex)
            {
                //  Geração de erro no log
                DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                return null;
            }
        }

        /// <summary>
        /// Doubles backslashes and single quotes so the value can sit inside a single-quoted MySQL
        /// literal. For example O'Brien\ becomes O''Brien\\. A null value becomes "" through
        /// Convert.ToString.
        /// </summary>
        private static string EscaparSql(object valor)
        {
            string texto = Convert.ToString(valor);
            return texto.Replace("\\", "\\\\").Replace("'", "''");
        }
    }
}
