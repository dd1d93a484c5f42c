/*
 * Builds, sends and tracks sales receipts for the remote sales API, using scanntech_venda_logs as
 * the per-receipt status table. MovimentosPorLog walks pending log rows joined with the sales
 * lines and skips receipts for which FechamentoTransmitido reports true. For the rest it either
 * resends the stored JSON, turning it into a cancellation when needed, or assembles the sale from
 * its items and payments, balances the payments and sends it. TransmitirMovimento and Transmitir
 * post the payload, store the JSON and write the outcome back to the log row. PorSituacao and
 * LimparErro list and reset errors, and ReenviarVendas rebuilds the log rows for a date range.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.Serialization;
using MideZo.Modules.Tarefas;
using LinearMonitorCommons.DB;
using Newtonsoft.Json;

namespace MideZo.Model.Scanntech
{
    /// <summary>
    /// Only DataMember properties are serialized, under the API's names; Caixa, Loja, Hora, the
    /// local ids and MessageErro stay out of the JSON.
    /// </summary>
    [DataContract]
    public class ScanntechVenda
    {
        public long? CodigoLocalScanntech { get; set; }
        public String Caixa { get; set; }
        public decimal TotalcomDesconto { get; set; }
        public TimeSpan Hora { get; set; }
        /// <summary>
        /// Holds "yyyy-MM-dd" while a receipt is read, "yyyy-MM-ddTHH:mm:ss.000-0300" once
        /// MovimentosPorLog adds the time, and "dd/MM/yyyy" in rows from PorSituacao.
        /// </summary>
        [DataMember(Name = "fecha")]
        public String DataVenda { get; set; }
        /// <summary>
        /// A cancellation is sent with a leading "-" on this number, and MovimentosPorLog searches
        /// the stored JSON for that form to tell whether the cancellation was already produced.
        /// </summary>
        [DataMember(Name = "numero")]
        public string NumeroCupom { get; set; }
        [DataMember(Name = "descuentoTotal")]
        public decimal DescontoTotal { get; set; }
        [DataMember(Name = "recargoTotal")]
        public decimal AcrescimoTotal { get; set; }
        [DataMember(Name = "codigoMoneda")]
        public string CodigoMoeda { get; set; }
        [DataMember(Name = "cotizacion")]
        public decimal Cotizacion { get; set; }
        [DataMember(Name = "total")]
        public decimal Total { get; set; }
        [DataMember(Name = "cancelacion")]
        public bool Cancelamento { get; set; }
        [DataMember(Name = "idCliente")]
        public string idCliente { get; set; }
        [DataMember(Name = "documentoCliente")]
        public string DocumentoCliente { get; set; }
        [DataMember(Name = "detalles")]
        public List<ScanntechVendaProduto> Produtos { get; set; }
        [DataMember(Name = "pagos")]
        public List<ScanntechVendaPagamento> Pagamentos { get; set; }
        public Int64 ScanntechLogVendaId { get; set; }
        public String Loja { get; set; }
        public String MessageErro { get; set; }
        [DataMember(Name = "codigoCanalVenta")]
        public Int32 CodigoCanalVenda { get; set; }
        [DataMember(Name = "descripcionCanalVenta")]
        public String DescricaoCanalVenda { get; set; }

        public enum Situacoes { Todos = 1, ComErros, SemErros }

        /// <summary>
        /// Chooses which pair of status and message columns LimparErro resets.
        /// </summary>
        [Flags]
        public enum TipoErros { EnvioVendas = 1, EnvioFechamentoPromocao = 2, EnvioFechamentoDiario = 3 };

        /// <summary>
        /// ***Example of the JSON (observe the nullable fields in "detalles" =>products)*** 
        /// {
        ///     "fecha": "2020-03-10", 
        ///     "numero": "008001", // NumeroCupom
        ///     "descuentoTotal": 0.00, 
        ///     "recargoTotal": 0.00, 
        ///     "codigoMoneda": 986, 
        ///     "cotizacion": 0.00, 
        ///     "total": 114.15, 
        ///     "cancelacion": false, 
        ///     "idCliente": null, 
        ///     "documentoCliente": null, 
        ///     "detalles": [ 
        ///         { 
        ///             "numeroItem": 1,//ITEM
        ///             "barras": "7898009224983", // - EAN
        ///             "codigo": "30683",//ITEM
        ///             "descripcion": "PRODUTO EXEMPLO - UND",
        ///             "cantidad": 1.0, //QUANTIDADE
        ///             "precioNormal": 114.150, //preco
        ///             "precioFinal": 114.15, // valor total //PECO
        ///             "descuentoFinal": 0.00, //DESCONTO
        ///             "importeFinal": 114.15,  // DESCONTO - VALOR TOTAL
        ///             "precioModificado": false, 
        ///             "pendienteInformar": false, 
        ///             "codigoMotivoAnulacion": null, 
        ///             "validacionCertificadoEdad": null 
        ///         } 
        ///     ], 
        ///     "pagos": [ 
        ///         { 
        ///             "numero": 1, 
        ///             "codigoTipoPago": 18, 
        ///             "codigoMoneda": 986, 
        ///             "cotizacion": 0.00, 
        ///             "total": 114.15 
        ///         } 
        ///     ] 
        /// } 
        /// </summary>

        public void MovimentosPorLog(ScanntechVendaLog logs, ScanntechConfig config, bool cancelamentos = false)
		{
			// QuantidadeVendas becomes the limit clause, capping how many log rows one call
			// handles. Failures inside the try are logged at the end and not rethrown.
			int tempo = config.QuantidadeVendas;

			string complementosql = "";
            String json_ = "";
            ScanntechVendaFechamentoDiario movimentoFechamentoDiario = new ScanntechVendaFechamentoDiario();

			// With cancelamentos set, only log rows flagged as cancelled are read.
			if (cancelamentos)
				complementosql = " where t.cancelamento = 1 ";

            try
            {
				// When the sales table is missing, nothing is read or sent.
				if (DBHelper.TabelaExistente(logs.TabelaVenda)) {
					// The query returns one row per log entry, grouped by date, receipt, till and
					// cancel flag. total_sem_cancelados sums total minus discount over the
					// receipt's tipo '1' lines and total_cancelados does the same over its tipo
					// '2' lines; lines of 10.00 with 1.00 off and 5.00, both tipo '1', give 14.00.
					// hora is '' when the receipt has no lines in the sales table.
					string sql =
						" select t.data, coalesce(l.hora, '') as hora, t.cupom, t.caixa, t.total_liquido,\r\n" +
						$"   coalesce((select sum(l2.total - l2.desconto) from {logs.TabelaVenda} l2 where l2.cupom = t.cupom and l2.data = t.data and l2.caixa = t.caixa and l2.tipo = '1'), 0) as total_sem_cancelados,\r\n" +
						$"   coalesce((select sum(l3.total - l3.desconto) from {logs.TabelaVenda} l3 where l3.cupom = t.cupom and l3.data = t.data and l3.caixa = t.caixa and l3.tipo = '2'), 0) as total_cancelados,\r\n" +
						$" t.id as scanntech_log_venda_id, t.cancelamento, coalesce(t.jsonvenda, '') as jsonvenda, t.codigo_local_scanntech, t.loja \r\n" +
						$" from {logs.TabelaLogScanntech} t \r\n" +
						$" left join {logs.TabelaVenda} as l on l.cupom = t.cupom and l.data = t.data and l.caixa = t.caixa {complementosql} " +
						$" group by t.data, t.cupom, t.caixa, t.cancelamento order by t.data, t.caixa, l.hora limit {tempo}";

					// conexao_ holds the open reader while conexaoInterna_ serves the lookups and
					// updates made for each row.
					using (var conexao_ = DBHelper.ConexaoBD()) {
						using (var conexaoInterna_ = DBHelper.ConexaoBD()) {
							using (var reader_ = DBHelper.RecuperaReader(sql, conexao_)) {
								while (reader_.Read()) {
									DateTime data = reader_.GetDateTime(reader_.GetOrdinal("data"));
									ScanntechVenda movimento = new ScanntechVenda();
									bool _cancelamentoBool = false;
									movimento.Caixa = reader_.GetString(reader_.GetOrdinal("caixa"));
									movimento.Loja = reader_.GetString(reader_.GetOrdinal("loja"));
									movimento.DataVenda = reader_.GetDateTime(reader_.GetOrdinal("data")).ToString("yyyy-MM-dd");
									movimento.ScanntechLogVendaId = reader_.GetInt64(reader_.GetOrdinal("scanntech_log_venda_id"));
									// When FechamentoTransmitido reports true, the receipt is
									// skipped entirely.
									if (!movimentoFechamentoDiario.FechamentoTransmitido(movimento.ScanntechLogVendaId, int.Parse(movimento.Loja), movimento.DataVenda, movimento.Caixa, conexaoInterna_))
									{
										json_ = reader_.GetString(reader_.GetOrdinal("jsonvenda"));

										movimento.CodigoLocalScanntech = (Int64?)EvneNex.DB.DBHelper.RecuperaCampoReader(reader_, "codigo_local_scanntech");
										movimento.NumeroCupom = reader_.GetString(reader_.GetOrdinal("cupom"));
										movimento.DescontoTotal = decimal.Zero;
										movimento.AcrescimoTotal = decimal.Zero;
										movimento.CodigoMoeda = "986";
										movimento.Cotizacion = decimal.Zero;
										_cancelamentoBool = Convert.ToBoolean(reader_.GetInt16(reader_.GetOrdinal("cancelamento")));
										movimento.Cancelamento = Convert.ToBoolean(reader_.GetInt16(reader_.GetOrdinal("cancelamento")));
										movimento.CodigoCanalVenda = (int)CanalVenta.VentaLocal;
										movimento.DescricaoCanalVenda = "VENDA NA LOJA";

										//EXISTE REGISTRO DO CUPOM, ESTÁ CANCELADO E FOI TRANSMITIDO COM ERRO OU FOI TRANSMITIDO SEM ERROS MAS NÃO FOI CANCELADO NO GESTÃO, PORTANTO, ENVIARÁ O CANCELAMENTO
										if (!json_.Equals(""))
										{
											// For receipt 008001 the marker is "numero":"-008001";
											// when the stored JSON already contains it, the
											// cancellation form was stored earlier and nothing is
											// sent.
											string docancelamento = "\"numero\":\"-" + movimento.NumeroCupom + "\"";
											if (!json_.Contains(docancelamento))
											{
												// The text replacements assume compact JSON with no
												// spaces around colons, which is the default output
												// of the JsonConvert.SerializeObject call in
												// Transmitir.
												if (_cancelamentoBool)
												{
													string decancelamento = "\"numero\":\"" + movimento.NumeroCupom + "\"";
													json_ = json_.Replace(decancelamento, docancelamento).Replace("\"cancelacion\":false", "\"cancelacion\":true");
												}

												//Essa parte eh referente a atualizacao do valor da venda liquido (anteriormente não foi salvo o total com os descontos corretos)
												if (reader_.GetDecimal(reader_.GetOrdinal("total_liquido")) == 0 && (reader_.GetString(reader_.GetOrdinal("hora")) != ""))
												{
													// Total is set only for the total_liquido update;
													// the payload sent below is the stored JSON text,
													// which this value does not change.
													movimento.Total = Util.FormataValorDecimal(reader_.GetDecimal(reader_.GetOrdinal("total_sem_cancelados")), 3);

													if (movimento.Cancelamento)
													{
														movimento.Total = Util.FormataValorDecimal(reader_.GetDecimal(reader_.GetOrdinal("total_cancelados")), 3);
													}

													// decimal.ToString follows the current culture; with
													// a comma decimal separator, 114,150 becomes the SQL
													// literal 114.150.
													string valor = movimento.Total.ToString().Replace(".", ""); valor = valor.Replace(",", ".");
													sql = String.Format("update scanntech_venda_logs set total_liquido = {0} where id = {1}", valor, movimento.ScanntechLogVendaId); EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(sql);
												}
												// Send errors are not propagated:
												// TransmitirMovimento writes the outcome to the log
												// row before rethrowing, so the loop moves on to the
												// next receipt.
												try
												{
													movimento.TransmitirMovimento(config, json_, movimento.Caixa);
												}
												catch (Exception) { }
											}
										}
										else if (reader_.GetString(reader_.GetOrdinal("hora")) != "")
										{
											// With no stored JSON, the sale is built from the
											// database, but only when the receipt has lines (hora
											// not empty); otherwise nothing is done for this row.
											movimento.Total = Util.FormataValorDecimal(reader_.GetDecimal(reader_.GetOrdinal("total_sem_cancelados")), 3);
											if (movimento.Cancelamento)
											{
												movimento.Total = Util.FormataValorDecimal(reader_.GetDecimal(reader_.GetOrdinal("total_cancelados")), 3);

												//DEU É RUIM....venda existe, falhou na transmissão, foi cancelada no gestão e tinha total_liquido zerado, por isso o total cancelado ficou zerado
												if (movimento.Total == 0)
													movimento.Total = Util.FormataValorDecimal(reader_.GetDecimal(reader_.GetOrdinal("total_sem_cancelados")), 3);
											}
											movimento.idCliente = null;
											movimento.DocumentoCliente = null;
											// Receipts whose item list is null or empty are not
											// sent, and their log row is left unchanged.
											movimento.Produtos = ScanntechVendaProduto.PorVenda(logs, movimento.NumeroCupom, Convert.ToDateTime(movimento.DataVenda), movimento.Caixa, movimento.Cancelamento, movimento.ScanntechLogVendaId, conexaoInterna_);
											//PASSO SERÁ REALIZADO SOMENTE PARA VENDAS QUE POSSUEM PRODUTOS
											if (movimento.Produtos != null && movimento.Produtos.Count > 0)
											{
												movimento.Pagamentos = ScanntechVendaPagamento.PorVenda(logs, movimento.NumeroCupom, Convert.ToDateTime(movimento.DataVenda), movimento.Caixa, conexaoInterna_);

												if (movimento.Pagamentos != null && movimento.Pagamentos.Count > 0)
												{
													// The header discount and surcharge are the sums of
													// each item's Desconto plus DescontoExtra and of its
													// AcrescimoTotal, each passed through
													// Util.FormataValorDecimal with 3.
													foreach (ScanntechVendaProduto produto in movimento.Produtos)
													{
														movimento.DescontoTotal += Util.FormataValorDecimal(produto.Desconto + produto.DescontoExtra, 3);
														movimento.AcrescimoTotal += Util.FormataValorDecimal(produto.AcrescimoTotal, 3);
													}

													// The first 8 characters of hora are the time,
													// joined with a fixed -0300 offset: 2020-03-10 and
													// 14:05:30 give 2020-03-10T14:05:30.000-0300. hora
													// must have at least 8 characters.
													string og_hora = reader_.GetString(reader_.GetOrdinal("hora")).Substring(0, 8);
													movimento.DataVenda = movimento.DataVenda + "T" + og_hora + ".000-0300";

													// Payments are balanced before serialization, since
													// json_ is empty here and Transmitir serializes this
													// object.
													AjustarValorFinalizadoras(movimento);

                                                    // Storing the total keeps total_liquido non-zero for
                                                    // a sale with a positive total, so the resend branch
                                                    // above skips its recomputation on a later pass.
                                                    string valor = movimento.Total.ToString().Replace(".", "");
                                                    valor = valor.Replace(",", ".");
                                                    sql = String.Format("update scanntech_venda_logs set total_liquido = {0} where id = {1}", valor, movimento.ScanntechLogVendaId);
                                                    EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(sql, false, conexaoInterna_);

                                                    try
													{
														// The sale goes out first as a normal sale; for a
														// cancelled row, a second payload follows with "-"
														// before the number and cancelacion true. Each
														// successful send overwrites jsonvenda, so the
														// stored cancellation carries the "-" marker that
														// makes later passes skip it. If the first send
														// throws, the cancellation is not attempted.
														movimento.Cancelamento = false;
														movimento.TransmitirMovimento(config, json_, movimento.Caixa);
														if (_cancelamentoBool)
														{
															json_ = "";
															movimento.Cancelamento = true;
															movimento.NumeroCupom = "-" + movimento.NumeroCupom;
															movimento.TransmitirMovimento(config, json_, movimento.Caixa);
														}
													}
													catch (Exception) { }
												}
											}
										}
									}
									// Cleared so that stored JSON from one row is never reused for
									// the next.
									json_ = "";
								}
							}
						}
					}
				}
            }
			catch (Exception ex)
			{
				EvneNex.DB.DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
			}
        }

        /// <summary>
        /// CodigoLocalScanntech must be set and Caixa must be numeric text; if either fails, the
        /// error is raised inside the try and recorded like any other. Success sets
        /// venda_transmitida to 1. An error with a message sets it to 0 for HTTP 504 or 408 and to
        /// 2 otherwise, which PorSituacao lists as an error. Every exception is rethrown once the
        /// finally block has written the row.
        /// </summary>
        public void TransmitirMovimento(ScanntechConfig config, String jsonVenda, string Caixa)
        {
            String strSQL = "update scanntech_venda_logs set ", _msgError = "";

            int _httpStatusRetorno = 0;
            try
            {
                var postUrl = ApiURL.ScanntechUrlVenda(config.CodigoEmpresa, (int)CodigoLocalScanntech, Convert.ToInt32(Caixa), config);
                Transmitir(config, postUrl, this, jsonVenda, ScanntechLogVendaId).Close();
                strSQL += $"venda_transmitida = 1 ";

            }
            catch (System.Net.WebException ex)
            {
                // A WebException without a response, such as a connection failure, leaves
                // _msgError empty, so no update is written and the row keeps its previous status.
                if (ex.Response != null)
                using (System.Net.WebResponse response = ex.Response)
                {
                    HttpWebResponse _response = (HttpWebResponse)response;
                    _httpStatusRetorno = (Int32)_response.StatusCode;
                    using (Stream data = _response.GetResponseStream())
                    using (var reader = new StreamReader(data))
                    {
                        _msgError = reader.ReadToEnd();
                        _msgError += $"\n JSON: {LinearMonitorCommons.Model.BaseModel.ToJson(this)}";
                    }
                }
                throw ex;
            }
            catch (Exception ex)
            {
                _msgError = ex.StackTrace;
                throw ex;
            }
            finally
            {
                if (!string.IsNullOrEmpty(_msgError))
                {
                    // Worked cases: 504 gives status 0 and 400 gives 2; a non-HTTP exception
                    // leaves the code at 0 and so also gives 2.
                    int status = _httpStatusRetorno == 504 || _httpStatusRetorno == 408 ? 0 : 2;
                    strSQL += $"venda_transmitida = {status}, msg_erro_venda = '{DBHelper.TrataCaracteresEspeciaisBD(_msgError)}' ";
                }

                // The statement runs only when a success or an error message added a set clause.
                if (strSQL != "update scanntech_venda_logs set ")
                {
                    strSQL += $"where id = {ScanntechLogVendaId} ";
                    EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(strSQL);
                }
            }
        }


        /// <summary>
        /// filtros is a raw SQL condition joined with "and" after the status condition and must not
        /// be null; an empty or blank string adds nothing. DataVenda is formatted dd/MM/yyyy for
        /// display.
        /// </summary>
        public static List<ScanntechVenda> PorSituacao(Situacoes situacao, String filtros)
        {
            List<ScanntechVenda> result = new List<ScanntechVenda>();
            try
            {
                String where = "";
                switch (situacao)
                {
                    case Situacoes.ComErros:
                        where = " venda_transmitida = 2 ";
                        break;
                    case Situacoes.SemErros:
                        where = " venda_transmitida = 0 ";
                        break;
                    default:
                        break;
                }

                string sql = "select id, cupom, data, caixa, loja, cancelamento, msg_erro_venda from scanntech_venda_logs";
                if (filtros.Trim() != string.Empty)
                    sql += $" where {where} and {filtros} ";
                else
                    sql += $" where {where} ";

                sql += @"  order by data, cupom,caixa,loja ";

                using (var conexao_ = DBHelper.ConexaoBD())
                {
                    using (var rd = DBHelper.RecuperaReader(sql, conexao_))
                    {
                        while (rd.Read())
                        {
                            ScanntechVenda venda = new ScanntechVenda()
                            {
                                ScanntechLogVendaId = rd.GetInt64(rd.GetOrdinal("id")),
                                Caixa = rd.GetString(rd.GetOrdinal("caixa")),
                                DataVenda = rd.GetDateTime(rd.GetOrdinal("data")).ToString("dd/MM/yyyy"),
                                NumeroCupom = rd.GetString(rd.GetOrdinal("cupom")),
                                Loja = rd.GetString(rd.GetOrdinal("loja")),
                                Cancelamento = Convert.ToBoolean(rd.GetInt16(rd.GetOrdinal("cancelamento")))
                            };

                            // A null message leaves MessageErro null.
                            if (!rd.IsDBNull(rd.GetOrdinal("msg_erro_venda")))
                                venda.MessageErro = rd.GetString(rd.GetOrdinal("msg_erro_venda"));

                            result.Add(venda);

                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return result;
        }

        /// <summary>
        /// Works on this instance's ScanntechLogVendaId, so the object must carry an id, such as
        /// one from PorSituacao; the chosen pair goes back to status 0 with a null message.
        /// </summary>
        public void LimparErro(ScanntechVenda.TipoErros tipoErro)
        {
            try
            {
                String strSQL = "";
                strSQL += "update scanntech_venda_logs set ";
                switch (tipoErro)
                {
                    case TipoErros.EnvioVendas:
                        strSQL += " venda_transmitida = 0, msg_erro_venda = null ";
                        break;
                    case TipoErros.EnvioFechamentoPromocao:
                        strSQL += " fechamento_promocao_transmitido = 0, msg_erro_promocao = null ";
                        break;
                    case TipoErros.EnvioFechamentoDiario:
                        strSQL += " fechamento_diario_transmitido = 0, msg_erro_diario = null ";
                        break;
                }
                strSQL += $" where id = {ScanntechLogVendaId}";
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(strSQL);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Each range stored in scanntech_reenvio_vendas is reprocessed through ReenviarVendas. The
        /// table is emptied only after every range has succeeded, because an exception skips the
        /// delete and leaves the ranges for the next call.
        /// </summary>
        public void ReenviarVendasMigration()
        {
            try
            {
                string strSQL = "select inicio, termino from scanntech_reenvio_vendas";
                using (var conexao_ = DBHelper.ConexaoBD())
                {
                    using (var rd = DBHelper.RecuperaReader(strSQL, conexao_))
                    {
                        while (rd.Read())
                        {
                            ReenviarVendas(rd.GetDateTime(rd.GetOrdinal("inicio")), rd.GetDateTime(rd.GetOrdinal("termino")));
                        }
                    }
                }

                strSQL = "delete from scanntech_reenvio_vendas";
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(strSQL);
            }
            catch (Exception)
            {

                throw;
            }
        }

        /// <summary>
        /// Throws ScanntechVendasException when no location is active. For each active location, it
        /// gathers the range's receipts from the monthly sales tables and inserts those missing
        /// from scanntech_venda_logs. It then resets the send and daily-closing status of all the
        /// range's receipts and deletes the matching rows of scanntech_fechamentos. Returns true on
        /// completion; errors are rethrown after the temporary table is dropped.
        /// </summary>
        public static bool ReenviarVendas(DateTime dataInicial, DateTime dataFinal)
        {
            List<ScanntechLocal> locaisAtivos = ScanntechLocal.Ativos();

            if (locaisAtivos.Count == 0)
            {
                throw new ScanntechVendasException("Nenhum local foi configurado. Configure os locais scanntech em Utilitários> Integrações> Scanntech> Configuração Scanntech.");
            }

            // The temporary copy of scanntech_venda_logs gets an index on (cupom, data, caixa,
            // loja), the key used by the per-receipt deletes below.
            string strSQL, tabtemporaria = DBHelper.RetornaNomeTabelaTemporaria("scann_vendalogs");
            try
            {
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL($"create table {tabtemporaria} like scanntech_venda_logs");
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL($"alter table {tabtemporaria} add index idxVenda (cupom, data, caixa, loja)");

                List<string> mesAno = ExtrairMesesAno(dataInicial, dataFinal);


                foreach (var loja in locaisAtivos)
                {
                    // a tabela temporária guarda só as vendas da loja corrente
                    EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("delete from " + tabtemporaria);

                    foreach (var m in mesAno)
                    {
                        // Branch 7 and month "0320" give table log007venda0320; months with no
                        // table are skipped.
                        string tabelaLog = "log" + loja.EmpresaCodigo.ToString("000") + "venda" + m;

                        if (DBHelper.TabelaExistente(tabelaLog))
                        {
                            // lpad turns the sales table's loja into three-digit text, so 0007
                            // becomes 007, the form matched against scanntech_venda_logs below.
                            strSQL = $"replace into {tabtemporaria} (cupom, caixa, data, loja) select distinct cupom, caixa, data, lpad(cast(loja as unsigned int), 3, 0) as loja from {tabelaLog} where data between '" + LinearMonitorCommons.Helper.FormataData(dataInicial, 0) + "' and '" + LinearMonitorCommons.Helper.FormataData(dataFinal, 0) + "' order by data, caixa, cupom, loja";
                            EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(strSQL);
                        }
                    }


                    //anteriormente o envio era feito com merge e gerava duplicações caso um cupom ja tivesse sido transmitido
                    //Logo, foi necossiro fazer um delete para passar no constraits de unique
                    strSQL = "select cupom, caixa, data, loja from scanntech_venda_logs where data between '" + LinearMonitorCommons.Helper.FormataData(dataInicial, 0) + "' and '" + LinearMonitorCommons.Helper.FormataData(dataFinal, 0) + "' and loja = '" + loja.EmpresaCodigo.ToString("000") + "'";
                    using (var conexao_ = DBHelper.ConexaoBD())
                    {
                        using (var rd = DBHelper.RecuperaReader(strSQL, conexao_))
                        {
                            while (rd.Read())
                            {
                                // One delete runs per receipt already logged for this location,
                                // leaving in the temporary table only the receipts not yet in
                                // scanntech_venda_logs.
                                strSQL = "delete from " + tabtemporaria + " where cupom = '" + rd.GetString(rd.GetOrdinal("cupom")) + "' and data = '" + LinearMonitorCommons.Helper.FormataData(rd.GetDateTime(rd.GetOrdinal("data")), 0) + "' and caixa = '" + rd.GetString(rd.GetOrdinal("caixa")) + "' and loja = '" + rd.GetString(rd.GetOrdinal("loja")) + "'";
                                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(strSQL);
                            }
                        }
                    }

                    // Positional select: the list must match the column order of
                    // scanntech_venda_logs, with null letting the id auto-increment; the other
                    // columns carry the temporary table's defaults.
                    strSQL = $"insert into scanntech_venda_logs select null, cupom, data, caixa, loja, total_liquido, cancelamento, venda_transmitida, msg_erro_venda, fechamento_promocao_transmitido, msg_erro_promocao, fechamento_diario_transmitido, msg_erro_diario, jsonvenda from " + tabtemporaria;
                    EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(strSQL);

                    // Every receipt of the range for this location, old or new, goes back to
                    // unsent with cleared messages; the promotion status columns are left as they
                    // were.
                    strSQL = $"update scanntech_venda_logs set venda_transmitida = 0, msg_erro_venda = '', fechamento_diario_transmitido = 0, msg_erro_diario = '' where data between '" + LinearMonitorCommons.Helper.FormataData(dataInicial, 0) + "' and '" + LinearMonitorCommons.Helper.FormataData(dataFinal, 0) + "' and loja = '" + loja.EmpresaCodigo.ToString("000") + "'";
                    EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(strSQL);

                    strSQL = "delete from scanntech_fechamentos where data_fechamento between '" + LinearMonitorCommons.Helper.FormataData(dataInicial, 0) + "' and '" + LinearMonitorCommons.Helper.FormataData(dataFinal, 0) + "' " +
                             $"and filial = {loja.EmpresaCodigo}";
                    EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(strSQL);
                }

                return true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                // Dropped even when a step failed.
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("drop table if exists " + tabtemporaria);
            }
        }

        /// <summary>
        /// Yields one MMyy suffix per month, starting from the first day of the start month and
        /// continuing while that day is not after dataFinal. For example, 2020-01-15 to 2020-03-02
        /// gives 0120, 0220 and 0320. A dataFinal before that first day gives an empty list.
        /// </summary>
        private static List<string> ExtrairMesesAno(DateTime dataInicial, DateTime dataFinal)
        {
            var datas = new List<string>();
            for (var data = new DateTime(dataInicial.Year, dataInicial.Month, 1); data <= dataFinal; data = data.AddMonths(1))
            {
                datas.Add(string.Format("{0:00}", data.Month) + data.Year.ToString().Substring(2, 2));
            }

            return datas;
        }

        /// <summary>
        /// Inserts the distinct receipts of every listed table that exists; it throws
        /// ScanntechVendasException only when none of the tables exists, not when they hold no
        /// sales in the range.
        /// </summary>
        private static void ProcessaReenvioVendas(List<string> nomeTabelas, DateTime dataInicial, DateTime dataFinal)
        {
            try
            {
                bool result = false;
                foreach (var nomeTabela in nomeTabelas)
                {
                    if (LinearMonitorCommons.DB.DBHelper.TabelaExistente(nomeTabela))
                    {
                        EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(@"insert into scanntech_venda_logs (cupom, caixa, data, loja) 
                        select distinct cupom, caixa, data, lpad(cast(loja as unsigned int), 3, 0) as loja 
                        from " + nomeTabela + " where data between " +
                            "'" + LinearMonitorCommons.Helper.FormataData(dataInicial, 0) + "' "
                            + "and '" + LinearMonitorCommons.Helper.FormataData(dataFinal, 0) + "' "
                            + "order by data, caixa, cupom, loja");
                        result = true;
                    }
                }

                if (!result)
                    throw new ScanntechVendasException("Não foram encontradas vendas no período informado.");

            }
            catch (System.Exception ex)
            {
                throw ex;
            }
        }


        /// <summary>
        /// True when any item carries a ClassificacaoDesconto; a null Produtos makes Where throw
        /// ArgumentNullException.
        /// </summary>
        private bool PossuiDescontoScanntech()
        {
            try
            {
                return Produtos.Where(p => p.ClassificacaoDesconto != null).FirstOrDefault() != null;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }


        /// <summary>
        /// Sends jsonVenda as it stands when it is not empty, otherwise the serialized modelo.
        /// jsonvenda and the text log are written only after Request returns. When Log_Envio is 1,
        /// the finally block also inserts a scanntech_envios_log row with tipo 1 and the HTTP
        /// status, or 0 when no response was obtained.
        /// </summary>
        private HttpWebResponse Transmitir(ScanntechConfig config, String postUrl, object modelo, String jsonVenda, Int64 idScanntech)
        {
            HttpWebResponse response = null;
            String jsonData = "";

            try
            {
                if (!jsonVenda.Equals(""))
                    jsonData = jsonVenda;
                else
                {
                    jsonData = JsonConvert.SerializeObject(modelo);
                    jsonVenda = jsonData;
                }

                response = HttpRequest.Request(postUrl, jsonData, HttpRequest.ScanntechHeaders(config), "POST");

                GravarJsonVenda(jsonData, idScanntech);

                LinearMonitorCommons.Helper.EscreverLogScanntech(postUrl + jsonData, "MOVIMENTOS");

            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (config.Log_Envio == 1)
                {
                    try
                    {
                        // Loja is written unquoted, so it must be numeric text; DataVenda is
                        // parsed back with Convert.ToDateTime to get the date column.
                        EvneNex.DB.DBHelper.ExecutaInstrucaoSQL($"insert into scanntech_envios_log values (null, {this.ScanntechLogVendaId}, '{this.NumeroCupom}', " +
                                                          $"'{Convert.ToDateTime(this.DataVenda).ToString("yyyy-MM-dd")}', '{this.Caixa}', {this.Loja}, " +
                                                            $"1, '{DateTime.Now.ToString("yyyy-MM-dd H:mm:ss")}', " +
                                                               $"'{EscaparTextoSql(jsonData)}', {(response != null ? (int)response.StatusCode : 0)})");
                    }
                    catch (Exception ex)
                    {
                        throw ex;
                    }
                }
            }

            return response;
        }

        /// <summary>
        /// O problema acontece quando a soma dos (itens valor unitarioComDesconto ou a soma dos itens quantidade x unitarioComDesconto) é diferente do valor total de pagamento
        /// Ex: 2 itens -> 3.13 unitario e 2 quantidade -> valor_unitario_com_desconto = 3.1250
        ///     Total da venda -> 3.13 + (2 * 3.13) = 9.39
        ///     É aqui que esta o problema: (2 itens x 3.1250) = 6.25 + 3.13 = 9.38
        /// </summary>
        /// <param name="venda"></param>
        private static void AjustarValorFinalizadoras(ScanntechVenda venda)
        {
            // With Total 9.38 and one payment of 9.39, valorRestante 9.38 is lower, so the payment
            // becomes 9.38. With Total 9.38 and two payments of 5.00, the first is raised to 9.38
            // after a divergence log entry and valorRestante drops to 0. The second is then cut to
            // 0 and removed by the filter. When the payments already add up to Total, only
            // zero-valued ones are dropped.
            try
            {
                decimal _totalFinalizadoras = 0;
                if (venda.Pagamentos.Count > 0)
                {
                    foreach (ScanntechVendaPagamento p in venda.Pagamentos)
                    {
                        _totalFinalizadoras += p.Total;
                    }

                    if (_totalFinalizadoras != venda.Total)
                    {
                        decimal valorRestante = venda.Total;

                        foreach (ScanntechVendaPagamento p in venda.Pagamentos)
                        {
                            if (valorRestante < p.Total)
                            {
                                p.Total = valorRestante;
                            }
                            else if (valorRestante > p.Total)
                            {
                                LinearMonitorCommons.Helper.EscreverLogScanntech("Divergencia entre Cupom e Finalizadora - Valores Cupom: " + valorRestante.ToString() + " Finalizadora: " + p.Total.ToString() +
                                                                                     " - Data:" + venda.DataVenda.ToString() + " - Cupom:" + venda.NumeroCupom + " - Caixa: " + venda.Caixa + " - Loja: " + venda.Loja, "DIVERGENCIA");
                                p.Total = valorRestante;
                            }
                            valorRestante -= p.Total;
                        }
                    }
                    venda.Pagamentos = venda.Pagamentos.Where(p => p.Total > 0).ToList();
                }
                else
                {
                    // Reached only with an empty payment list, which MovimentosPorLog never
                    // passes, since it calls this method only when Pagamentos has entries; the
                    // added payment is type 9 in currency 986 for the whole total.
                    var fin = new ScanntechVendaPagamento();
                    fin.CodigoTipoPagamento = 9;
                    fin.CodigoMoeda = "986";
                    fin.Total = venda.Total;
                    fin.Cotizacion = 1;
                    venda.Pagamentos.Add(fin);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }


        /// <summary>
        /// Fills only the DataMember properties from their JSON names; the local fields keep their
        /// defaults.
        /// </summary>
        private static ScanntechVenda ConverterJsonVenda(string json_)
        {
            return JsonConvert.DeserializeObject<ScanntechVenda>(json_);
        }


        /// <summary>
        /// Overwrites jsonvenda with the latest payload sent, so after a cancellation the stored
        /// text is the "-" form.
        /// </summary>
        private static void GravarJsonVenda(String jsonVenda, Int64 ScanntechLogVendaId)
        {
            try
            {
                String strSQL = $"update scanntech_venda_logs set jsonvenda = '{EscaparTextoSql(jsonVenda)}' where id = {ScanntechLogVendaId}";
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(strSQL);
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Null becomes an empty string; D'AGUA becomes D''AGUA, and a single backslash becomes
        /// two.
        /// </summary>
        private static string EscaparTextoSql(string texto)
        {
            return (texto ?? "").Replace("\\", "\\\\").Replace("'", "''");
        }

        /// <summary>
        /// Retorna os dados de cada venda efetuada, através do filtro de Loja
        /// </summary>
        /// <param name="filtros_"></param>
        /// <returns>Listagem com vendas da loja</returns>
        public static List<ScanntechVenda> RecuperaTodasVendas(Filtros filtros_)
        {
            List<ScanntechVenda> Vendas = new List<ScanntechVenda>();

            // Returns an empty list when the table named in Filtros does not exist. caixa is
            // padded to 3 digits, while loja is padded to 4 in the sales table but to 3 when
            // matching scanntech_venda_logs, so loja 7 compares as 0007 and 007. Totals are
            // rounded to 2 places per receipt and till.
            if (!DBHelper.TabelaExistente(filtros_.Tabela)) return Vendas;

            // Monta Consulta SQL contendo os dados necessários
            string Consulta = $@"select a.cupom, round(sum(a.total),2) as total, round(sum(a.desconto),2) as desconto,
                            round(sum(a.total) - sum(a.desconto),2) as total_comdesconto,a.hora,b.id as scanntechlogvendaid from {filtros_.Tabela} a 
                            left join scanntech_venda_logs b on a.cupom = b.cupom and b.loja = '{EscaparTextoSql(filtros_.Loja.PadLeft(3, '0'))}' 
                            where a.caixa = '{EscaparTextoSql(filtros_.Caixa.PadLeft(3, '0'))}' and a.loja = '{EscaparTextoSql(filtros_.Loja.PadLeft(4, '0'))}' 
                            and a.data = '{LinearMonitorCommons.Helper.FormataData(filtros_.Data, 0)}'
                            group by a.cupom,a.caixa
                            order by a.hora";

            using (var conexao_ = DBHelper.ConexaoBD())
            {
                using (var reader = LinearMonitorCommons.DB.DBHelper.RecuperaReader(Consulta, conexao_))
                {
                    // Para cada linha retornada na consulta faz o preenchimento dos campos da classe
                    while (reader.Read())
                    {
                        ScanntechVenda row = new ScanntechVenda
                        {
                            NumeroCupom = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "cupom"),
                            Total = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "total"),
                            DescontoTotal = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "desconto"),
                            TotalcomDesconto = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "total_comdesconto"),
                            Hora = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "hora"),
                            ScanntechLogVendaId = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "scanntechlogvendaid")
                        };

                        Vendas.Add(row);
                    }
                }
            }

            return Vendas;
        }

        //Retorna a lista de vendas para envio caso tenham promoções retroativas
        public static List<ScanntechVenda> RecuperaVendasxPromocoes(Filtros filtros_)
        {
            // The query returns one row per qualifying item line, not per receipt. A receipt
            // therefore appears once for each discounted item of promotion type 5 whose
            // promo_retroativo has no promocao row for the branch; Filtros.Loja is used unpadded
            // here.
            List<ScanntechVenda> Vendas = new List<ScanntechVenda>();

            if (!DBHelper.TabelaExistente(filtros_.Tabela)) return Vendas;

            // Monta Consulta SQL contendo os dados necessários
            string Consulta = $@"select a.cupom,a.data,a.caixa,a.item,a.total,a.hora from {filtros_.Tabela} a 
                            left join promocao b on a.promo_retroativo = b.codigo and b.empresa = '{EscaparTextoSql(filtros_.Loja)}'
                            where a.desconto > 0 and a.tipo_promo = 5 and b.codigo is null 
                            order by a.data,a.caixa,a.cupom";

            using (var conexao_ = DBHelper.ConexaoBD())
            {
                using (var reader = LinearMonitorCommons.DB.DBHelper.RecuperaReader(Consulta, conexao_))
                {
                    // Para cada linha retornada na consulta faz o preenchimento dos campos da classe
                    while (reader.Read())
                    {
                        ScanntechVenda row = new ScanntechVenda
                        {
                            NumeroCupom = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "cupom"),
                            Caixa = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "caixa"),
                            DataVenda = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "data"),
                            Hora = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "hora"),
                            Total = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "total")
                        };

                        Vendas.Add(row);
                    }
                }
            }

            return Vendas;
        }

    }
}
