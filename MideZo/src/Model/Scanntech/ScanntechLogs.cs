/*
 * Maps Scanntech integration data: it builds payment records for one sale from its finalization
 * and TEF log tables, replays queued product, barcode and price changes from
 * scanntech_produto_logs as HTTP calls, and reads promotions from JSON into DataContract classes.
 * For product logs, rows are loaded through PendentesSincronizacao or ComErros, which both use
 * ConstroiDefaultScanntechLog. Transmitir stores the config in a field and then dispatches to a
 * Sincronizar method by entity and operation. TratarResposta then writes an error code and message
 * back onto the row, or leaves it untouched. LimparErro and ExcluirLog act on a row by Id, and the
 * constant classes hold the integer and string codes these steps compare.
 */
using MideZo.Modules.Tarefas;
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Reflection;
using System.Runtime.Serialization;

namespace MideZo.Model.Scanntech
{
    /// <summary>
    /// Abstract only so it cannot be instantiated; it serves purely as a holder for integer status
    /// codes.
    /// </summary>
    public abstract class ScanntechLogsStatus
    {
        public const int PENDENTE_ENVIO = 0;
        public const int TRANSMITIDO = 1;
        public const int ERRO = 2;
    }

    /// <summary>
    /// CodigoProveedorQR has EmitDefaultValue = false, so a null provider is left out of the JSON,
    /// while the other nullable or string members (bank, client document, card fields) are written
    /// as explicit nulls.
    /// </summary>
    [DataContract]
    public class ScanntechVendaPagamento
    {
        // Código do Tipo de Pagamento
        [DataMember(Name = "codigoTipoPago")]
        public int CodigoTipoPagamento { get; set; }

        // Código do Provedor de QR Code
        [DataMember(Name = "codigoProveedorQR", EmitDefaultValue = false)]
        public int? CodigoProveedorQR { get; set; }

        // Código do Banco do Documento do Cliente
        [DataMember(Name = "codigoBanco")]
        public int? CodigoBanco { get; set; }

        // Descrição do Banco do Documento do Cliente
        [DataMember(Name = "descripcionBanco")]
        public string DescricaoBanco { get; set; }

        // Moeda
        [DataMember(Name = "codigoMoneda")]
        public string CodigoMoeda { get; set; }

        // Valor
        [DataMember(Name = "importe")]
        public decimal Total { get; set; }

        // Cotação
        [DataMember(Name = "cotizacion")]
        public decimal Cotizacion { get; set; }

        // Documento do Cliente
        [DataMember(Name = "documentoCliente")]
        public string DocumentoCliente { get; set; }

        // BIN do Cartão
        [DataMember(Name = "bin")]
        public string Bin { get; set; }

        // Últimos Dígitos do Cartão
        [DataMember(Name = "ultimosDigitosTarjeta")]
        public string UltimosDigitosTarjeta { get; set; }

        // Número de Autorização
        [DataMember(Name = "numeroAutorizacion")]
        public string NumeroAutorizacion { get; set; }

        // Código do Cartão
        [DataMember(Name = "codigoTarjeta")]
        public string CodigoCartao { get; set; }

        // Detalhe do Pagamento
        [DataMember(Name = "detalleFinalizadora")]
        public string NomeFinalizadora { get; set; }

        /// <summary>
        /// Builds one payment per finalization row of the sale identified by caixa, cupom and data
        /// that has a positive net value. It uses the caller's connection, which it neither opens
        /// nor disposes. Both table names come from logScann, and a missing finalization table
        /// yields an empty list without querying. Read or mapping errors are logged through
        /// TrataErroLog and rethrown.
        /// </summary>
        public static List<ScanntechVendaPagamento> PorVenda(ScanntechVendaLog logScann, string cupom, DateTime data, string caixa, IDbConnection _conexao)
        {
            List<ScanntechVendaPagamento> listaPagto = new List<ScanntechVendaPagamento>();
            if (!DBHelper.TabelaExistente(logScann.TabelaFinalizacao))
                return listaPagto;
            try
            {
                // A finalizadoras row matches when its empresa is 999 or the log's company. The
                // TEF log is left-joined on coupon (cast to a number), register, date and value,
                // so a payment without a TEF record still appears with null bin, authorization and
                // digits. Caixa and cupom go through EscapaTexto before they are placed inside
                // quotes.
                string query = "select log.valorliq as total, fin.codMPSATNFCe, tef.bin, tef.autorizacao, tef.ultimos_digitos_cartao, fin.nome from " + logScann.TabelaFinalizacao + " log inner join finalizadoras fin on fin.codigo = log.codigo "
                    + string.Format("and (fin.empresa = 999 or fin.empresa = {0}) ", logScann.EmpresaCodigo)
                    + "left join " + logScann.TabelaLogTef + " tef on cast(log.cupom as unsigned) = tef.cupom and log.caixa = tef.caixa and log.data = tef.emissao and log.valor = tef.valor where log.caixa ='" + EscapaTexto(caixa) + "' and log.cupom = '" + EscapaTexto(cupom) + "' and log.data = '" + Helper.FormataData(data) + "' and log.valorliq > 0";
                using (IDataReader reader = DBHelper.RecuperaReader(query, _conexao))
                {
                    while (reader.Read())
                    {
                        // Lógica Comum
                        ScanntechVendaPagamento logPagamento = new ScanntechVendaPagamento();
                        // Type 9 stays as the default when codMPSATNFCe is null; otherwise
                        // FormataCodigoTipoPago maps it, e.g. code 4 gives 13 and code 20 gives
                        // 14.
                        logPagamento.CodigoTipoPagamento = 9;
                        // Lógica de Venda
                        if (!reader.IsDBNull(reader.GetOrdinal("codMPSATNFCe")))
                            logPagamento.CodigoTipoPagamento = FormataCodigoTipoPago(Convert.ToInt32(reader.GetValue(reader.GetOrdinal("codMPSATNFCe"))));
                        logPagamento.CodigoProveedorQR = null;
                        // Only type 14 gets provider 1; every other type leaves it null, so the
                        // serializer omits the field.
                        if (logPagamento.CodigoTipoPagamento == 14)
                            logPagamento.CodigoProveedorQR = 1;
                        logPagamento.CodigoBanco = null;
                        logPagamento.DescricaoBanco = null;

                        // Fixando o valor de R$1,00 Real
                        logPagamento.CodigoMoeda = "986";
                        // Total comes from valorliq, aliased as total in the query, while the TEF
                        // join above matches on log.valor.
                        logPagamento.Total = reader.GetDecimal(reader.GetOrdinal("total"));
                        logPagamento.Cotizacion = 1;

                        logPagamento.DocumentoCliente = null;
                        logPagamento.Bin = !reader.IsDBNull(reader.GetOrdinal("bin")) ? reader.GetString(reader.GetOrdinal("bin")) : null;
                        logPagamento.UltimosDigitosTarjeta = !reader.IsDBNull(reader.GetOrdinal("ultimos_digitos_cartao")) ? reader.GetString(reader.GetOrdinal("ultimos_digitos_cartao")) : null;
                        string auto = !reader.IsDBNull(reader.GetOrdinal("autorizacao")) ? reader.GetString(reader.GetOrdinal("autorizacao")) : null;
                        // Authorization is cut to its first six characters: "1234567" becomes
                        // "123456", while "12345" and null pass through unchanged.
                        logPagamento.NumeroAutorizacion = auto?.Length >= 6 ? auto.Substring(0, 6) : auto;
                        logPagamento.CodigoCartao = null;
                        logPagamento.NomeFinalizadora = reader.GetString(reader.GetOrdinal("nome"));
                        // Type 9 (cash and any unmapped code) and type 14 (Pix/QR) drop whatever
                        // card data the TEF join found, so only types 10, 11, 12 and 13 keep bin,
                        // digits and authorization.
                        if (logPagamento.CodigoTipoPagamento == 9 || logPagamento.CodigoTipoPagamento == 14)
                        {
                            logPagamento.Bin = null;
                            logPagamento.CodigoCartao = null;
                            logPagamento.UltimosDigitosTarjeta = null;
                            logPagamento.NumeroAutorizacion = null;
                        }
                        listaPagto.Add(logPagamento);
                    }
                }
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                throw;
            }
            return listaPagto;
        }

        private static string EscapaTexto(string valor)
        {
            // Doubles backslashes and single quotes, e.g. a'b\c becomes a''b\\c. A null input
            // returns null, and string concatenation then inserts it as an empty string.
            return valor?.Replace("\\", "\\\\").Replace("'", "''");
        }

        /// <summary>
        /// Any code not listed here, including 0 or negative values, falls to 9, so type 9 results
        /// from both code 1 and unknown codes.
        /// </summary>
        private static int FormataCodigoTipoPago(int codMPSATNFCe)
        {
            switch (codMPSATNFCe)
            {
                // Dinheiro
                case 1: return 9;
                // Cheque
                case 2: return 11;
                // Débito e Vale Alimentação
                case 3:
                case 5: return 10;
                // Crédito
                case 4: return 13;
                // Voucher
                case 10:
                case 11:
                case 12:
                case 13: return 12;
                // Pix e QRCODE
                case 17:
                case 20: return 14;
                // Outros
                default: return 9;
            }
        }
    }

    /// <summary>
    /// One queued row from scanntech_produto_logs, plus the URL path from scanntech_urls when
    /// loaded by PendentesSincronizacao. It carries [DataContract] but no [DataMember], so
    /// DataContract serialization writes none of its properties.
    /// </summary>
    [DataContract]
    public class ScanntechProdutoLog
    {
        /// <summary>
        /// Passed to MonitorException when a product deletion is refused; Transmitir compares the
        /// exception's HResult with it so that this case is not recorded as an error.
        /// </summary>
        private const int ProdutoNaoExcluivel = -135715775;

        public Int64 Id { get; set; }
        public Int64 ProdutoCodigo { get; set; }
        public String ProdutoDescricao { get; set; }
        public Int32? EmpresaCodigo { get; set; }
        public long? CodigoLocalScanntech { get; set; }
        /// <summary>
        /// Raw payload text. Inserts and updates send it as the request body, and barcode deletions
        /// pass it to ApiURL.ScanntechUrl instead.
        /// </summary>
        public String Data { get; set; }
        public Int32 EntidadeIntegracao { get; set; }
        public Int32 Operacao { get; set; }
        public String URL { get; set; }
        public String MensagemErro { get; set; }
        /// <summary>
        /// Stays at DateTime.MinValue when data_erro is null or when the row comes from
        /// PendentesSincronizacao.
        /// </summary>
        public DateTime DataHoraErro { get; set; }
        public String CodigoErro { get; set; }

        /// <summary>
        /// Assigned only by Transmitir before it dispatches; the private Sincronizar methods read
        /// BaseUrl, CodigoEmpresa and headers from it.
        /// </summary>
        private ScanntechConfig scanntechConfig;

        /// <summary>
        /// Returns one product's rows that are still to be sent: those with no error code, or with
        /// 408, 500, 599 or 504, which are retried without needing LimparErro. The inner join drops
        /// rows whose entity and operation pair has no scanntech_urls entry. Results come in
        /// ascending id order. The method opens and disposes its own connection.
        /// </summary>
        public static List<ScanntechProdutoLog> PendentesSincronizacao(long codigoProduto)
        {
            // Logs sem erros
            // Erros de timeout, servidor indisponível ou dns
            List<ScanntechProdutoLog> listaLog = new List<ScanntechProdutoLog>();
            try
            {
                string query = String.Format("select logs.id,logs.es1_cod,logs.es1_empresa,logs.data,logs.entidade_integracao,logs.operacao, logs.scanntech_local,urls.url \r\n                from scanntech_produto_logs logs\r\n                inner join scanntech_urls urls on urls.entidade_integracao = logs.entidade_integracao and urls.operacao = logs.operacao\r\n                where (codigo_erro is null or codigo_erro in ('408','500','599','504'))\r\n                and es1_cod = {0}\r\n                order by id", codigoProduto);
                using (IDbConnection conexao = DBHelper.ConexaoBD())
                using (IDataReader reader = DBHelper.RecuperaReader(query, conexao))
                {
                    while (reader.Read())
                    {
                        ScanntechProdutoLog log = ConstroiDefaultScanntechLog(reader);
                        log.URL = reader.GetString(reader.GetOrdinal("url"));
                        listaLog.Add(log);
                    }
                }
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                throw;
            }
            return listaLog;
        }

        /// <summary>
        /// Lists every row with an error code, across all products. The left join keeps rows whose
        /// product is no longer in es1p and gives them a placeholder description. Optional error
        /// columns keep their property defaults when null.
        /// </summary>
        public static List<ScanntechProdutoLog> ComErros()
        {
            List<ScanntechProdutoLog> listaLog = new List<ScanntechProdutoLog>();
            try
            {
                String query = "select logs.*,es1p.es1_desc";
                query += " from scanntech_produto_logs logs";
                query += " left join es1p on es1p.es1_cod = logs.es1_cod ";
                query += "where not logs.codigo_erro  is null order by id ";
                using (IDbConnection conexao = DBHelper.ConexaoBD())
                using (IDataReader reader = DBHelper.RecuperaReader(query, conexao))
                {
                    while (reader.Read())
                    {
                        ScanntechProdutoLog log = ConstroiDefaultScanntechLog(reader);
                        if (!reader.IsDBNull(reader.GetOrdinal("es1_desc"))) log.ProdutoDescricao = reader.GetString(reader.GetOrdinal("es1_desc"));
                        else log.ProdutoDescricao = "Produto Não Existe na Base de Dados";
                        if (!reader.IsDBNull(reader.GetOrdinal("message_erro"))) log.MensagemErro = reader.GetString(reader.GetOrdinal("message_erro"));
                        if (!reader.IsDBNull(reader.GetOrdinal("data_erro"))) log.DataHoraErro = reader.GetDateTime(reader.GetOrdinal("data_erro"));
                        if (!reader.IsDBNull(reader.GetOrdinal("codigo_erro"))) log.CodigoErro = reader.GetString(reader.GetOrdinal("codigo_erro"));
                        listaLog.Add(log);
                    }
                }
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                throw;
            }
            return listaLog;
        }

        /// <summary>
        /// Sends this row to Scanntech with the given config and records the outcome. Every path,
        /// including the early returns in the catch blocks, ends in the finally block, where
        /// TratarResposta decides what to write and the response is closed.
        /// </summary>
        public void Transmitir(ScanntechConfig config)
        {
            // exceptionMessage starts as an empty string so TratarResposta can call IndexOf on it
            // even when no exception occurred.
            System.Net.HttpWebResponse response = null;
            System.Net.WebResponse errorResponse = null;
            String exceptionMessage = "";
            try
            {
                scanntechConfig = config;
                // Entity codes without a case here, such as Promocao (4), leave response null and
                // the message empty, so TratarResposta writes nothing for them.
                switch (EntidadeIntegracao)
                {
                    case ScantechEntidadeIntegracao.Produto:
                        response = SincronizarProduto();
                        break;

                    case ScantechEntidadeIntegracao.CodigoBarras:
                        response = SincronizarCodigoBarra();
                        break;

                    case ScantechEntidadeIntegracao.Precos:
                        response = SincronizarPreco();
                        break;
                }
            }
            catch (System.Net.WebException wex)
            {
                // The WebException may carry the server's HTTP response; its body is read into
                // exceptionMessage so the server's text is stored with the status code. Without a
                // response, as with a name-resolution failure, response stays null and the message
                // stays empty, so nothing is written and the row stays pending.
                errorResponse = wex.Response;
                response = (System.Net.HttpWebResponse)errorResponse;
                //Capturando o Retorno.
                if (response != null)
                {
                    using (Stream data = response.GetResponseStream())
                    using (var reader = new StreamReader(data))
                    {
                        exceptionMessage = reader.ReadToEnd();
                    }
                }

                // Returning here still runs the finally block.
                return;
            }
            catch (Exception ex)
            {
                // A refused product deletion leaves the message empty. With response null,
                // TratarResposta then writes nothing, so the row keeps a null error code and
                // PendentesSincronizacao offers it again. Any other exception is stored with code
                // -9999.
                if (ex.HResult != ProdutoNaoExcluivel)
                {
                    exceptionMessage = "Exception:: " + ex.Message + "\n" + ex.StackTrace;
                }
                return;
            }
            finally
            {
                // A 200 or 208 writes nothing; other statuses, and non-empty messages without a
                // response, are written to the row. If TratarResposta's own fallback update
                // throws, that exception leaves Transmitir.
                TratarResposta(response, exceptionMessage);
                if (response != null)
                {
                    response.Close();
                }
                if (errorResponse != null)
                {
                    errorResponse = null;
                }
            }
        }

        /// <summary>
        /// Nulls the three error columns for this Id. The row then matches PendentesSincronizacao
        /// again and counts under pendentes in QtdePorSituacao.
        /// </summary>
        public void LimparErro()
        {
            try
            {
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(String.Format("update scanntech_produto_logs set codigo_erro = null, data_erro = null, message_erro = null \r\n                where id = {0}", Id));
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Deletes the row for this Id; exceptions from the statement propagate unchanged.
        /// </summary>
        public void ExcluirLog()
        {
            try
            {
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(String.Format("delete from scanntech_produto_logs where id = {0}", Id));
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Counts rows with no error code, and rows with an error code for each of entities 1, 2
        /// and 3. Example: rows (1, null), (1, '500') and (3, '404') give pendentes 1,
        /// produto_com_erros 1, codigo_barra_com_erros 0 and preco_com_erros 1. A row with a
        /// retryable code counts as an error here, even though PendentesSincronizacao still returns
        /// it.
        /// </summary>
        public static Dictionary<String, Int64> QtdePorSituacao()
        {
            Dictionary<String, Int64> qtdes = null;
            try
            {
                String query = "select sum(CASE WHEN codigo_erro IS NULL THEN 1 ELSE 0 END) as pendentes,";
                query += " sum(CASE WHEN entidade_integracao = 1 AND NOT codigo_erro IS NULL THEN 1 ELSE 0 END) as produto,";
                query += " sum(CASE WHEN entidade_integracao = 2 AND NOT codigo_erro IS NULL THEN 1 ELSE 0 END) as codigo_barra,";
                query += " sum(CASE WHEN entidade_integracao = 3 AND NOT codigo_erro IS NULL THEN 1 ELSE 0 END) as preco";
                query += " from scanntech_produto_logs";

                using (IDbConnection conexao = DBHelper.ConexaoBD())
                using (IDataReader reader = DBHelper.RecuperaReader(query, conexao))
                {
                    qtdes = new Dictionary<string, long>();

                    if (reader.Read())
                    {
                        // SUM over an empty table yields NULL, which is read as 0. If no row were
                        // read at all, the dictionary would come back empty rather than null.
                        qtdes.Add("pendentes", reader.IsDBNull(reader.GetOrdinal("pendentes")) ? 0 : reader.GetInt64(reader.GetOrdinal("pendentes")));
                        qtdes.Add("produto_com_erros", reader.IsDBNull(reader.GetOrdinal("produto")) ? 0 : reader.GetInt64(reader.GetOrdinal("produto")));
                        qtdes.Add("codigo_barra_com_erros", reader.IsDBNull(reader.GetOrdinal("codigo_barra")) ? 0 : reader.GetInt64(reader.GetOrdinal("codigo_barra")));
                        qtdes.Add("preco_com_erros", reader.IsDBNull(reader.GetOrdinal("preco")) ? 0 : reader.GetInt64(reader.GetOrdinal("preco")));
                    }
                }
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                throw;
            }
            return qtdes;
        }

        /// <summary>
        /// Fills the columns shared by both loaders; every caller's query must select id, es1_cod,
        /// es1_empresa, data, scanntech_local, entidade_integracao and operacao, or GetOrdinal
        /// throws.
        /// </summary>
        private static ScanntechProdutoLog ConstroiDefaultScanntechLog(IDataReader reader)
        {
            try
            {
                ScanntechProdutoLog log = new ScanntechProdutoLog();
                // Id and es1_cod are read with GetInt32 and widened to Int64, while the company,
                // local, entity and operation columns are read with GetInt16, so the typed getters
                // expect those column types.
                log.Id = reader.GetInt32(reader.GetOrdinal("id"));
                log.ProdutoCodigo = reader.GetInt32(reader.GetOrdinal("es1_cod"));
                if (!reader.IsDBNull(reader.GetOrdinal("es1_empresa"))) log.EmpresaCodigo = reader.GetInt16(reader.GetOrdinal("es1_empresa"));
                if (!reader.IsDBNull(reader.GetOrdinal("data"))) log.Data = reader.GetString(reader.GetOrdinal("data"));
                if (!reader.IsDBNull(reader.GetOrdinal("scanntech_local"))) log.CodigoLocalScanntech = reader.GetInt16(reader.GetOrdinal("scanntech_local"));
                log.EntidadeIntegracao = reader.GetInt16(reader.GetOrdinal("entidade_integracao"));
                log.Operacao = reader.GetInt16(reader.GetOrdinal("operacao"));
                return log;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Inserts POST Data to a URL without the product code. Updates PUT Data and deletions send
        /// DELETE with an empty body, both to a URL built with ProdutoCodigo. Other operations
        /// return null, which leads Transmitir to write nothing.
        /// </summary>
        private System.Net.HttpWebResponse SincronizarProduto()
        {
            try
            {
                switch (Operacao)
                {
                    case ScanntechOperacoes.Insercao:
                        return HttpRequest.Request(scanntechConfig.BaseUrl + ApiURL.ScanntechUrl(URL, scanntechConfig.CodigoEmpresa, true), Data, HttpRequest.ScanntechHeaders(scanntechConfig), "POST");

                    case ScanntechOperacoes.Atualizacao:
                        return HttpRequest.Request(scanntechConfig.BaseUrl + ApiURL.ScanntechUrl(URL, scanntechConfig.CodigoEmpresa, ProdutoCodigo, true), Data, HttpRequest.ScanntechHeaders(scanntechConfig), "PUT");

                    case ScanntechOperacoes.Exclusao:
                        // Deletion goes ahead only when the product is inactive in every company
                        // or missing; otherwise the MonitorException carries ProdutoNaoExcluivel,
                        // and Transmitir leaves the row unmarked.
                        if (!Produto.InativoTodasEmpresasOuInexistenteScanntech(ProdutoCodigo)) throw new MonitorException("Produto não pode ser excluído na Scanntech porque esta ativo em alguma empresa ou não foi excluído no banco.", MonitorExceptionEnum.Types.Alerta, ProdutoNaoExcluivel);
                        return HttpRequest.Request(scanntechConfig.BaseUrl + ApiURL.ScanntechUrl(URL, scanntechConfig.CodigoEmpresa, ProdutoCodigo, true), "", HttpRequest.ScanntechHeaders(scanntechConfig), "DELETE");

                    default:
                        return null;
                }
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Inserts POST Data to the product's barcode URL. Other operations, such as Atualizacao,
        /// return null and write nothing.
        /// </summary>
        private System.Net.HttpWebResponse SincronizarCodigoBarra()
        {
            try
            {
                switch (Operacao)
                {
                    case ScanntechOperacoes.Insercao:
                        return HttpRequest.Request(scanntechConfig.BaseUrl + ApiURL.ScanntechUrl(URL, scanntechConfig.CodigoEmpresa, ProdutoCodigo, true), Data, HttpRequest.ScanntechHeaders(scanntechConfig), "POST");

                    case ScanntechOperacoes.Exclusao:
                        // For deletion, the barcode text in Data goes into the URL and the body is
                        // empty.
                        return HttpRequest.Request(scanntechConfig.BaseUrl + ApiURL.ScanntechUrl(URL, scanntechConfig.CodigoEmpresa, ProdutoCodigo, Data, true), "", HttpRequest.ScanntechHeaders(scanntechConfig), "DELETE");

                    default:
                        return null;
                }
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        private System.Net.HttpWebResponse SincronizarPreco()
        {
            try
            {
                switch (Operacao)
                {
                    case ScanntechOperacoes.Atualizacao:
                        // Price updates need CodigoLocalScanntech. When it is null, .Value throws
                        // InvalidOperationException, which is logged, rethrown, and stored by
                        // Transmitir with code -9999.
                        return HttpRequest.Request(scanntechConfig.BaseUrl + ApiURL.ScanntechUrl(URL, scanntechConfig.CodigoEmpresa, ProdutoCodigo, CodigoLocalScanntech.Value, true), Data, HttpRequest.ScanntechHeaders(scanntechConfig), "PUT");
                    default:
                        return null;
                }
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Turns the outcome of Transmitir into at most one update of this row. It writes nothing
        /// for success, for an empty message without a response, or for an error body containing
        /// ARTICULO_BORRADO. Any other case sets the error date, message and code.
        /// </summary>
        private void TratarResposta(System.Net.HttpWebResponse response, String exceptionMessage)
        {
            String query = "";
            String message = "";
            try
            {
                // Without a response, a non-empty message is written with code -9999. An empty
                // message writes nothing to the table.
                if (response == null)
                {
                    message = exceptionMessage;
                    if (!String.IsNullOrEmpty(message))
                    {
                        message = DBHelper.TrataCaracteresEspeciaisBD(message);
                        query = String.Format("update scanntech_produto_logs set data_erro = Now(), message_erro = '{0}', codigo_erro = '{1}' ", message, "-9999");
                    }
                }
                else
                {
                    // 200 and 208 count as success and leave the row as it is, including any error
                    // columns it already had.
                    switch ((Int32)response.StatusCode)
                    {
                        case 200:
                        case 208:
                            query = "";
                            break;

                        default:
                            // Error bodies containing ARTICULO_BORRADO are not recorded, so the
                            // row keeps its current error columns.
                            if (exceptionMessage.IndexOf("ARTICULO_BORRADO") == -1)
                            {
                                message = response.StatusDescription + "\n" + exceptionMessage;
                                message = DBHelper.TrataCaracteresEspeciaisBD(message);
                                // Example: a 404 whose body is X stores StatusDescription, a
                                // newline and X as message_erro, with codigo_erro '404'.
                                query = String.Format("update scanntech_produto_logs set data_erro = Now(), message_erro = '{0}', codigo_erro = '{1}' ", message, (Int32)response.StatusCode);
                            }
                            break;
                    }
                }
                if (!String.IsNullOrEmpty(query))
                {
                    // The where clause is appended only when an update was built, so each update
                    // targets only this row.
                    query += String.Format(" where id = {0}", Id);
                    EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(query);
                }
            }
            catch (Exception ex)
            {
                // If building or running the update fails, the exception text itself is stored
                // with -9999. A failure of this second update propagates to the caller.
                message = ex.Message + "\n" + ex.StackTrace;
                message = DBHelper.TrataCaracteresEspeciaisBD(message);
                query = String.Format("update scanntech_produto_logs set data_erro = Now(), message_erro = '{0}',codigo_erro = '{1}' ", message, "-9999");
                query += String.Format(" where id = {0}", Id);
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(query);
            }
        }
    }

    /// <summary>
    /// Promocao has no Descricao text, so it returns an empty string, and Transmitir has no case
    /// for it.
    /// </summary>
    public class ScantechEntidadeIntegracao
    {
        public const int Produto = 1;
        public const int CodigoBarras = 2;
        public const int Precos = 3;
        public const int Promocao = 4;

        public static String Descricao(int entidade)
        {
            switch (entidade)
            {
                case ScantechEntidadeIntegracao.CodigoBarras:
                    return "Código de Barras";

                case ScantechEntidadeIntegracao.Produto:
                    return "Produto";

                case ScantechEntidadeIntegracao.Precos:
                    return "Preços";

                default:
                    return "";
            }
        }
    }

    /// <summary>
    /// Recuperacao has no Descricao text and no case in any Sincronizar method.
    /// </summary>
    public class ScanntechOperacoes
    {
        public const int Insercao = 1;
        public const int Atualizacao = 2;
        public const int Exclusao = 3;
        public const int Recuperacao = 4;

        public static string Descricao(int operacao)
        {
            switch (operacao)
            {
                case ScanntechOperacoes.Insercao:
                    return "Inclusão";

                case ScanntechOperacoes.Atualizacao:
                    return "Atualização";

                case ScanntechOperacoes.Exclusao:
                    return "Exclusão";

                default:
                    return "";
            }
        }
    }

    /// <summary>
    /// total and results map to Total and Promocoes. StatusCode has no DataMember, so
    /// deserialization leaves it at 0.
    /// </summary>
    [DataContract]
    public class ScanntechPromocaoLote
    {
        public Int64 StatusCode { get; set; }

        [DataMember(Name = "total")]
        public Int64 Total { get; set; }

        [DataMember(Name = "results")]
        public List<ScanntechPromocao> Promocoes { get; set; }

        /// <summary>
        /// Fetches promotions for one company and local with the given status via GET, and
        /// deserializes the UTF-8 body into a batch. Exceptions, including a failed request or
        /// unreadable JSON, are rethrown to the caller.
        /// </summary>
        public static ScanntechPromocaoLote SincronizarPendentes(ScanntechConfig config, ScanntechLocal local, String status, TipoPromoScanntech tipopromocao = TipoPromoScanntech.promociones)
        {
            ScanntechPromocaoLote promocoes = null;
            try
            {
                var url = string.Empty;

                // Only promocionesConLimitePorTicket and promociones choose a base path; for any
                // other value, url stays empty when ScanntechUrlPromocao builds the full address.
                if (tipopromocao == TipoPromoScanntech.promocionesConLimitePorTicket)
                {
                    url = ApiURL.ScanntechUrlPromocaoComLimite();
                }
                if (tipopromocao == TipoPromoScanntech.promociones)
                {
                    url = ApiURL.ScanntechUrlPromocao();
                }

                // local.CodigoLocalScanntech is cast to Int64, so a local without a code cannot
                // form the request.
                System.Net.HttpWebResponse response = HttpRequest.Request(config.BaseUrl + ApiURL.ScanntechUrlPromocao(url, config.CodigoEmpresa, (Int64)local.CodigoLocalScanntech, status, false), "", HttpRequest.ScanntechHeaders(config), "GET");
                using (Stream dataStream = response.GetResponseStream())
                using (var reader = new StreamReader(dataStream, System.Text.Encoding.UTF8))
                {
                    promocoes = BaseModel.DeserializeJSon<ScanntechPromocaoLote>(reader.ReadToEnd());
                }
            }
            catch (Exception)
            {
                throw;
            }

            return promocoes;
        }

        /// <summary>
        /// Makes the same GET as SincronizarPendentes, always on the plain promotions path, and
        /// returns true only for status 200. Exceptions from the request propagate, so false is
        /// returned only when a non-200 response comes back as a response.
        /// </summary>
        public static Boolean VerificaStatusServidor(ScanntechConfig config, ScanntechLocal local, String status)
        {
            Boolean status_ok;
            try
            {
                var url = ApiURL.ScanntechUrlPromocao();
                System.Net.HttpWebResponse response = HttpRequest.Request(config.BaseUrl + ApiURL.ScanntechUrlPromocao(url, config.CodigoEmpresa, (Int64)local.CodigoLocalScanntech, status, false), "", HttpRequest.ScanntechHeaders(config), "GET");

                if (response.StatusCode == System.Net.HttpStatusCode.OK)
                {
                    status_ok = true;
                }
                else
                {
                    status_ok = false;
                }
                response.Close();

            }
            catch (Exception)
            {
                throw;
            }

            return status_ok;
        }
    }

    /// <summary>
    /// String values for promotion types. PRECO_FIXO has a Portuguese name but holds PRECIO_FIJO,
    /// so compare against the value rather than the constant name.
    /// </summary>
    public abstract class ScanntechTipoPromocao
    {
        public const String LLEVA_PAGA = "LLEVA_PAGA";
        public const String ADICIONAL_DESCUENTO = "ADICIONAL_DESCUENTO";
        public const String ADICIONAL_REGALO = "ADICIONAL_REGALO";
        public const String PRECO_FIXO = "PRECIO_FIJO";
        public const String DESCUENTO_VARIABLE = "DESCUENTO_VARIABLE";
        public const String DESCUENTO_FIJO = "DESCUENTO_FIJO";
    }

    /// <summary>
    /// The amounts are nullable, so a field absent from the JSON stays null instead of becoming 0.
    /// </summary>
    [DataContract]
    public class ScanntechPromocaoDetalhes
    {
        [DataMember(Name = "condiciones")]
        public ListaItems Condicoes { get; set; }

        [DataMember(Name = "beneficios")]
        public ListaItems Beneficios { get; set; }

        [DataMember(Name = "precio")]
        public Decimal? Preco { get; set; }

        [DataMember(Name = "descuento")]
        public Decimal? Desconto { get; set; }

        [DataMember(Name = "paga")]
        public Decimal? QtdePagar { get; set; }
    }

    /// <summary>
    /// Used for both condiciones and beneficios; either list is null when the JSON omits it.
    /// </summary>
    [DataContract]
    public class ListaItems
    {
        [DataMember(Name = "items")]
        public List<ScanntechPromocaoItem> items { get; set; }

        [DataMember(Name = "formasPago")]
        public List<ScanntechPromocaoFormasPago> formasPago { get; set; }
    }

    /// <summary>
    /// Quantidade is a non-nullable decimal, so it is 0 when cantidad is absent.
    /// </summary>
    [DataContract]
    public class ScanntechPromocaoItem
    {
        [DataMember(Name = "cantidad")]
        public Decimal Quantidade { get; set; }

        [DataMember(Name = "articulos")]
        public List<ScanntechPromocaoProduto> Produtos { get; set; }
    }

    [DataContract]
    public class ScanntechPromocaoProduto
    {
        [DataMember(Name = "nombre")]
        public String Nome { get; set; }

        [DataMember(Name = "codigoBarras")]
        public String CodigoBarra { get; set; }
    }

    /// <summary>
    /// EmpresaCodigo has no DataMember, so it is 0 after deserialization and must be set
    /// separately. The validity dates stay as the API's strings, and LimitePorCupom is 0 when
    /// limitePromocionesPorTicket is absent.
    /// </summary>
    [DataContract]
    public class ScanntechPromocao
    {
        public int EmpresaCodigo { get; set; }

        [DataMember(Name = "id")]
        public Int64 IdPromocao { get; set; }

        [DataMember(Name = "titulo")]
        public String Titulo { get; set; }

        [DataMember(Name = "descripcion")]
        public String Descricao { get; set; }

        [DataMember(Name = "tipo")]
        public String Tipo { get; set; }

        [DataMember(Name = "detalles")]
        public ScanntechPromocaoDetalhes Detalhes { get; set; }

        [DataMember(Name = "autor")]
        public Autor Autor { get; set; }

        [DataMember(Name = "vigenciaDesde")]
        public String InicioVigencia { get; set; }

        [DataMember(Name = "vigenciaHasta")]
        public String FimVigencia { get; set; }

        [DataMember(Name = "limitePromocionesPorTicket")]
        public Int32 LimitePorCupom { get; set; }
    }

    [DataContract]
    public class Autor
    {
        [DataMember(Name = "descripcion")]
        public String Descricao { get; set; }
    }

    /// <summary>
    /// Status strings with Portuguese names and Spanish values, e.g. ACEITA holds ACEPTADA.
    /// </summary>
    public abstract class ScanntechPromocaoStatus
    {
        public const String ACEITA = "ACEPTADA";
        public const String REJEITADA = "RECHAZADA";
        public const String PENDENTES = "PENDIENTE";
    }
}
