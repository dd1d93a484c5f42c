/*
 * For each selected row whose Status_arq is in a fixed set, finds the XML files for that document
 * on disk and appends them to ObjFilesReturn through AdicionarArquivo. The row's nStatus picks
 * which files are needed: the authorized file (1, 2, 3), a cancellation file (2), an inutilization
 * file (4) or a denial file (10). Each file is sought under a configured log path first, then
 * under default folder names built from the base directory. Missing authorized or cancellation
 * files are rebuilt from a web-service query (WsConsultarChaveNFCe) and clsRecriar. The first row
 * that cannot be fully resolved ends the whole run with false.
 */
namespace DorveTo.Model
{
	using VelleTo.NFeLib.Funcoes;
	using System;
	using System.Collections.Generic;
	using System.IO;
	using System.Xml;
	using EvneNex.DB;
	using EvneNex.Entities.Vendas;
	using EvneNex.Model;
	using static EvneNex.Model.Enums;
	using FileParameter = EvneNex.Model.FileParameter;
	using WSRow = EvneNex.Model.WSRow;

	public partial class PainelNFCe
	{
		/// <summary>
		/// Returns true only when every qualifying row yielded all its files; returns false on the
		/// first unresolved file, on nStatus 9 or 5, on an invalid name part, or on any exception.
		/// ObjFilesReturn is only appended to, never cleared, so entries added for earlier rows
		/// stay in it when false is returned.
		/// </summary>
		public bool ThRecriarArquivosNFCe(List<WSRow> dtgRows, ref List<FileParameter> ObjFilesReturn, bool InserirExtensaoCaixa = false)
		{
			// strModal is the optional caixa suffix given to AdicionarArquivo; these variables
			// live outside the loop and are reassigned per row as each branch needs them.
			string
			strModal = "",
			strPath = "",
			strPathCanc = "",
			strPathInut = "",
			strPathDenegada = "",
			strRetorno = "";

			// One clsRecriar instance and one RetornoRecriar slot serve every row that needs
			// regeneration.
			clsRecriar ObjRecriar = new clsRecriar();
			Empresa Empresa = null;
			object RetornoRecriar = null;


			// Passed by ref to RecriarXMLMYSQL on each regeneration.
			string strVersaoLayout = "";

			// Any exception, such as a failed Convert on a row field or Convert.ToDateTime on an
			// unparsable strDataRec2, lands in the catch and yields false.
			try
			{
				foreach (WSRow row in dtgRows)
				{
					// Rows with any other Status_arq are skipped without effect; the choice of
					// files below is driven by nStatus, not by Status_arq.
					if (row.Status_arq == 1 || row.Status_arq == 3 || row.Status_arq == 2 || row.Status_arq == 4 || row.Status_arq == 9 || row.Status_arq == 5
						|| row.Status_arq == 10)
					{
						// strDataRec may later be replaced for cancelled documents, while
						// strDataRec2 always keeps the row's own date; both are tried when
						// building paths.
						string
						strDataRec = row.strDataRec,
						strDataRec2 = row.strDataRec,
						strChaveNFe = row.StrChaveNFe;
						int
						nCaixa = Convert.ToInt32(row.nCaixa),
						nStatus = Convert.ToInt32(row.nStatus);
						string
						strProtocoloDenegada = row.StrProtocoloNFCe;
						int
						nLojaDenegada = Convert.ToInt32(row.nLojaNFCe),
						iSerieDenegada = Convert.ToInt32(row.iSerieNFCe);
						long
						idDenegada = Convert.ToInt64(row.lNumNFCe),
						nRv = Convert.ToInt64(row.lNRV);
						string n_cStat = Convert.ToString(row.n_cStat);

						int
						iTipoArq = Convert.ToInt32(row.iTipoArq);

						// The key and protocol become parts of file names; a character from
						// Path.GetInvalidFileNameChars in either aborts the whole method, while
						// null or empty values pass.
						if (!ComponenteNomeArquivoValido(strChaveNFe) || !ComponenteNomeArquivoValido(strProtocoloDenegada))
						{
							return false;
						}

						double idregistro = Convert.ToDouble(row.idregistro);
						int modelo = Convert.ToInt32(row.modelo);

						string xversao = "";
						int tpAmb = 0;
						// Caixa number padded to three digits, e.g. caixa 12 gives ".012".
						if (InserirExtensaoCaixa)
						{
							strModal = "." + nCaixa.ToString("000");
						}
						else
						{
							strModal = "";
						}

						// If no company is found, the later Emp_Codigo access throws and the catch
						// returns false.
						Empresa = Empresa.LocalizarPorCodigo(nLojaDenegada, false);

						// Every modelo other than 65, including 0 and 59, is resolved as NFe for
						// the configured log paths.
						TipoDocumento tipoDoc = modelo == 65 ? TipoDocumento.NFCe : TipoDocumento.NFe;
						// Only modelo 0 and 65 read the layout version and environment from the
						// parametro table; the version lookup is filtered by company, the
						// environment lookup is not, and an empty version falls back to "4.00".
						switch(modelo)
                        {
							case 0:
							case 65:
								xversao = DBHelper.LerNome("parametro", "empresa = " + Convert.ToString(Empresa.Emp_Codigo) + " and pr_chave = 'PDV_NFCE_VERSAO_LAYOUT'", "pr_valor", "C");
								tpAmb = Convert.ToInt32(DBHelper.LerNome("parametro", "pr_chave = 'PDV_NFCE_TIPO_AMBIENTE'", "pr_valor", "N"));

                                if(string.IsNullOrEmpty(xversao))
								{
									xversao = "4.00";
								}
								break;
						}
						// An environment of 0, either unread or stored as 0, is treated as 1.
						if (tpAmb == 0)
						{
							tpAmb = 1;
						}

						// Filled by WsConsultarChaveNFCe; Filial is kept so the cancellation step
						// can reuse the same query result.
						object Config = null;
						object Filial = null;

						// For a cancelled document strDataRec takes the date from EncontraDataFim,
						// giving a second date to search under.
						if (nStatus == 2)
						{
							strDataRec = EncontraDataFim(strDataRec2, idDenegada, nCaixa, nLojaDenegada, iSerieDenegada, nRv);
						}

						// These statuses need the authorized file; status 2 also runs the
						// cancellation step below, so it adds two files.
						if (nStatus == 2 || nStatus == 1 || nStatus == 3)
						{
							wsLinear_arqs dadosArqs = new wsLinear_arqs();

							// When a stored record exists for the key, its XMLNFCE content is
							// decoded from Base64.
							dadosArqs = dadosArqs.LocalizarChaveNFCe(strChaveNFe, false);

							string _xml = "";

							if (dadosArqs != null)
							{
								_xml = clsGeral.RetornaStringFromBase64(dadosArqs.XMLNFCE);
							}

							// Tries the path built from the row's own date first, then the one
							// from strDataRec; the two differ only when status 2 replaced
							// strDataRec.
							strPath = EncontraPathRecriarNormal(
							(CodigoModelo)modelo,
							strDataRec2,
							strChaveNFe, nCaixa, row, Empresa);

							if (!File.Exists(strPath))
							{
								strPath =
								EncontraPathRecriarNormal(
							(CodigoModelo)modelo,
							strDataRec,
							strChaveNFe, nCaixa, row, Empresa);
							}

							// ValidarProtocoloAssinaturaXML takes strPath by ref, so the path
							// actually added is whatever it leaves there.
							if (File.Exists(strPath)
								&& clsGeral.ValidarProtocoloAssinaturaXML(WSStatus.Normal, ref strPath, row, Empresa,
								(CodigoModelo)modelo))
							{
								AdicionarArquivo(ObjFilesReturn, strModal, strPath);
							}
							else
							{
								// Fallback location: the configured procNFe log path, or when that
								// is blank a default under the base directory by month (MM-yyyy),
								// day (Dia-07 for day 7) and store (Filial-03 for store 3), named
								// CFe for modelo 59 and NFe…-procNFe otherwise.
								strPath = EvneNex.Util.ResolverPathLogXML(Convert.ToInt32(Empresa.Emp_Codigo), TipoPath.procNFe, tipoDoc, strChaveNFe);

								if (strPath.Trim() == "")
								{
									if (modelo == 59)
									{
										strPath = clsGeralBM.RetornaDiretorioBase()
											+ "CFe\\" + Convert.ToDateTime(strDataRec2).ToString("MM-yyyy") + "\\Dia-" + Convert.ToDateTime(strDataRec2).Day.ToString("00")
											+ "\\Filial-" + nLojaDenegada.ToString("00") + "\\CFe" + strChaveNFe + ".xml";
									}
									else
									{
										strPath = clsGeralBM.RetornaDiretorioBase()
											+ "NFCe\\" + Convert.ToDateTime(strDataRec2).ToString("MM-yyyy") + "\\Dia-" + Convert.ToDateTime(strDataRec2).Day.ToString("00")
											+ "\\Filial-" + nLojaDenegada.ToString("00") + "\\NFe" + strChaveNFe + "-procNFe.xml";
									}
								}
								
								// The regenerated file takes the caixa suffix too when
								// InserirExtensaoCaixa is set.
								strPath = strPath + strModal;

								Filial = null; 
								Config = null;

								// CFe (modelo 59) is never queried or regenerated; only a file
								// already at strPath counts.
								if (modelo != 59)
								{
									WsConsultarChaveNFCe(nCaixa, nLojaDenegada, strChaveNFe, ref Config, ref Filial, idDenegada, iSerieDenegada, nRv, strDataRec2, idregistro, iTipoArq);
									
									// cStat 100 or 150 uses the raw RetXML as protocol text; cStat
									// 101 serializes protNFe and strips the XML declaration; any
									// other value leaves strRetorno as it was.
									if (Filial != null && ((dynamic)Filial).strRetorno != null
										&& (Convert.ToInt16(((dynamic)Filial).strRetorno.cStat) == 100 || Convert.ToInt16(((dynamic)Filial).strRetorno.cStat) == 150))
									{
										strRetorno = ((dynamic)Filial).RetXML;
									}

									if (Filial != null && ((dynamic)Filial).strRetorno != null
										&& Convert.ToInt16(((dynamic)Filial).strRetorno.cStat) == 101)
									{
										strRetorno = EvneNex.Util.RemoveXMLDeclaration((XmlDocument)FuncoesNFe.Serializar(((dynamic)Filial).strRetorno.protNFe)).InnerXml;
									}

									if (modelo != 59)
									{
										// Regenerates the document from both dates, layout
										// version, environment, target path and protocol text;
										// success is judged only by whether strPath exists
										// afterwards.
										ObjRecriar.RecriarXMLMYSQL(ref strChaveNFe, ref RetornoRecriar, ref strVersaoLayout, nLojaDenegada.ToString(), nCaixa.ToString(), iSerieDenegada.ToString(), idDenegada.ToString(), nRv.ToString(), false, strDataRec, strDataRec2, xversao, tpAmb, strPath, strRetorno, 0d, false, false);
									}
								}

								if (File.Exists(strPath))
								{
									// For iTipoArq 4 the rebuilt file must also pass protocol and
									// signature validation; other types are added once the file
									// exists, and either failure ends the method with false.
									if (iTipoArq != 4 || iTipoArq == 4 && clsGeral.ValidarProtocoloAssinaturaXML(
										WSStatus.Normal, ref strPath, row, Empresa,
										(CodigoModelo)modelo))
									{
										AdicionarArquivo(ObjFilesReturn, strModal, strPath);
									}
									else
									{
										return false;
									}
								}
								else
								{
									return false;
								}
							}
						}
						// Cancellation file candidates are tried in order: configured nProt path
						// or default Cancelamentos folder without Filial (…xml.NNN), then with the
						// Filial folder, then with the suffix before .xml (…-CancNFe.NNN.xml), and
						// finally a file saved from the web-service reply.
						if (nStatus == 2)
						{
							// strPath now holds the configured cancellation path, so the blank
							// checks below test that path, not the authorized file's; when it is
							// set, each later attempt re-checks the same path.
							strPathCanc = strPath = EvneNex.Util.ResolverPathLogXML(Convert.ToInt32(Empresa.Emp_Codigo), TipoPath.nProt, tipoDoc, strChaveNFe);

							if (strPath.Trim() == "")
							{
								if (modelo == 59)
								{
									strPathCanc = clsGeralBM.RetornaDiretorioBase()
										+ "CFe\\" + Convert.ToDateTime(strDataRec2).ToString("MM-yyyy") + "\\Dia-" + Convert.ToDateTime(strDataRec2).Day.ToString("00")
										+ "\\Cancelamentos\\CFe" + strChaveNFe + "-Canc.xml." + nCaixa.ToString("000");
								}
								else
								{
									strPathCanc = clsGeralBM.RetornaDiretorioBase()
										+ "NFCe\\" + Convert.ToDateTime(strDataRec2).ToString("MM-yyyy") + "\\Dia-" + Convert.ToDateTime(strDataRec2).Day.ToString("00")
										+ "\\Cancelamentos\\NFe" + strChaveNFe + "-CancNFe.xml." + nCaixa.ToString("000");
								}
							}

							if (System.IO.File.Exists(strPathCanc) && clsGeral.ValidarProtocoloAssinaturaXML(
								WSStatus.Cancelado, ref strPathCanc, row, Empresa,
								(CodigoModelo)modelo))
							{
								AdicionarArquivo(ObjFilesReturn, strModal, strPathCanc);
							}
							else
							{
                                if (strPath.Trim() == "")
                                {
                                    if(modelo == 59)
                                    {
										strPathCanc = clsGeralBM.RetornaDiretorioBase()
											+ "CFe\\" + Convert.ToDateTime(strDataRec2).ToString("MM-yyyy") + "\\Dia-" + Convert.ToDateTime(strDataRec2).Day.ToString("00")
											+ "\\Filial-" + nLojaDenegada.ToString("00") + "\\Cancelamentos\\CFe" + strChaveNFe + "-Canc.xml."
											+ nCaixa.ToString("000");
									}
									else
									{
										strPathCanc = clsGeralBM.RetornaDiretorioBase()
											+ "NFCe\\" + Convert.ToDateTime(strDataRec2).ToString("MM-yyyy") + "\\Dia-" + Convert.ToDateTime(strDataRec2).Day.ToString("00")
											+ "\\Filial-" + nLojaDenegada.ToString("00") + "\\Cancelamentos\\NFe" + strChaveNFe + "-CancNFe.xml."
											+ nCaixa.ToString("000");
									}
								}
								if (System.IO.File.Exists(strPathCanc)
									&& clsGeral.ValidarProtocoloAssinaturaXML(WSStatus.Cancelado, ref strPathCanc, row,
										Empresa, (CodigoModelo)modelo))
								{
									AdicionarArquivo(ObjFilesReturn, strModal, strPathCanc);
								}
								else
								{
									if (strPath.Trim() == "")
									{
										if (modelo == 59)
										{
											strPathCanc = clsGeralBM.RetornaDiretorioBase()
												+ "CFe\\" + Convert.ToDateTime(strDataRec2).ToString("MM-yyyy") + "\\Dia-" + Convert.ToDateTime(strDataRec2).Day.ToString("00")
												+ "\\Filial-" + nLojaDenegada.ToString("00") + "\\Cancelamentos\\CFe" + strChaveNFe + "-Canc." + nCaixa.ToString("000")
												+ ".xml";
										}
										else
										{
											strPathCanc = clsGeralBM.RetornaDiretorioBase()
												+ "NFCe\\" + Convert.ToDateTime(strDataRec2).ToString("MM-yyyy") + "\\Dia-" + Convert.ToDateTime(strDataRec2).Day.ToString("00")
												+ "\\Filial-" + nLojaDenegada.ToString("00") + "\\Cancelamentos\\NFe" + strChaveNFe + "-CancNFe." + nCaixa.ToString("000")
												+ ".xml";
										}
									}
									if (System.IO.File.Exists(strPathCanc)
										&& clsGeral.ValidarProtocoloAssinaturaXML(WSStatus.Cancelado, ref strPathCanc, row,
											Empresa, (CodigoModelo)modelo))
									{
										AdicionarArquivo(ObjFilesReturn, strModal, strPathCanc);
									}
									else
									{
										// Queries only if the authorized step did not already fill
										// Filial; for modelo 59 Filial stays null.
										if (modelo != 59 && Filial == null)
										{
											WsConsultarChaveNFCe(nCaixa, nLojaDenegada, strChaveNFe, ref Config, ref Filial, idDenegada, iSerieDenegada, nRv, strDataRec2, idregistro, iTipoArq);
										}

										// Here cStat 100 and 101 both take the raw RetXML.
										if (Filial != null && ((dynamic)Filial).strRetorno != null
											&& (Convert.ToInt16(((dynamic)Filial).strRetorno.cStat) == 100 || Convert.ToInt16(((dynamic)Filial).strRetorno.cStat) == 101))
										{
											strRetorno = ((dynamic)Filial).RetXML;
										}

										// Only without a configured path: creates the
										// Cancelamentos folder and writes RetXML under the
										// …xml.NNN name; with Filial null the dynamic access
										// throws and the catch returns false.
										if (strPath.Trim() == "")
										{
											if (modelo == 59)
											{
												strPathCanc = clsGeralBM.RetornaDiretorioBase()
													+ "CFe\\" + Convert.ToDateTime(strDataRec2).ToString("MM-yyyy") + "\\Dia-" + Convert.ToDateTime(strDataRec2).Day.ToString("00")
													+ "\\Filial-" + nLojaDenegada.ToString("00") + "\\Cancelamentos";
											}
											else
											{
												strPathCanc = clsGeralBM.RetornaDiretorioBase()
													+ "NFCe\\" + Convert.ToDateTime(strDataRec2).ToString("MM-yyyy") + "\\Dia-" + Convert.ToDateTime(strDataRec2).Day.ToString("00")
													+ "\\Filial-" + nLojaDenegada.ToString("00") + "\\Cancelamentos";
											}

											if (!Directory.Exists(strPathCanc))
											{
												Directory.CreateDirectory(strPathCanc);
											}

											if (modelo == 59)
											{
												strPathCanc = strPathCanc + "\\CFe" + strChaveNFe + "-Canc.xml." + nCaixa.ToString("000");
											}
											else
											{
												strPathCanc = strPathCanc + "\\NFe" + strChaveNFe + "-CancNFe.xml." + nCaixa.ToString("000");
											}

											EvneNex.Util.SalvarXML(((dynamic)Filial).RetXML,
											strPathCanc);
										}

										if (System.IO.File.Exists(strPathCanc)
											&& clsGeral.ValidarProtocoloAssinaturaXML(WSStatus.Cancelado, ref strPathCanc, row,
												Empresa, (CodigoModelo)modelo))
										{
											AdicionarArquivo(ObjFilesReturn, strModal, strPathCanc);
										}
										else
										{
											return false;
										}
									}
								}
							}
						}
						// Statuses 9 and 5 end the whole run with false, after any files of
						// earlier rows were already added.
						if (nStatus == 9 || nStatus == 5)
						{
							return false;
						}
						// Inutilization files are named by the protocol string rather than the key
						// and go through the same three path candidates, with no validation and no
						// regeneration.
						if (nStatus == 4)
						{
							strPathInut = strPath = EvneNex.Util.ResolverPathLogXML(Convert.ToInt32(Empresa.Emp_Codigo), TipoPath.proc_Inutilizacao, tipoDoc, strChaveNFe);
							

							if (strPath.Trim() == "")
							{
								if (modelo == 59)
								{
									strPathInut = clsGeralBM.RetornaDiretorioBase()
										+ "CFe\\" + Convert.ToDateTime(strDataRec2).ToString("MM-yyyy") + "\\Dia-" + Convert.ToDateTime(strDataRec2).Day.ToString("00")
										+ "\\Inutilizados\\CFe" + strProtocoloDenegada + "-Inut.xml." + nCaixa.ToString("000");
								}
								else
								{
									strPathInut = clsGeralBM.RetornaDiretorioBase()
										+ "NFCe\\" + Convert.ToDateTime(strDataRec2).ToString("MM-yyyy") + "\\Dia-" + Convert.ToDateTime(strDataRec2).Day.ToString("00")
										+ "\\Inutilizados\\NFe" + strProtocoloDenegada + "-InutNFe.xml." + nCaixa.ToString("000");
								}
							}

							if (System.IO.File.Exists(strPathInut))
							{
								AdicionarArquivo(ObjFilesReturn, strModal, strPathInut);
							}
							else
							{
								if (strPath.Trim() == "")
								{
									if (modelo == 59)
									{
										strPathInut = clsGeralBM.RetornaDiretorioBase()
											+ "CFe\\" + Convert.ToDateTime(strDataRec2).ToString("MM-yyyy") + "\\Dia-" + Convert.ToDateTime(strDataRec2).Day.ToString("00")
											+ "\\Filial-" + nLojaDenegada.ToString("00") + "\\Inutilizados\\CFe" + strProtocoloDenegada + "-Inut.xml." + nCaixa.ToString("000");
									}
									else
									{
										strPathInut = clsGeralBM.RetornaDiretorioBase()
											+ "NFCe\\" + Convert.ToDateTime(strDataRec2).ToString("MM-yyyy") + "\\Dia-" + Convert.ToDateTime(strDataRec2).Day.ToString("00")
											+ "\\Filial-" + nLojaDenegada.ToString("00") + "\\Inutilizados\\NFe" + strProtocoloDenegada + "-InutNFe.xml." + nCaixa.ToString("000");
									}
								}

								if (System.IO.File.Exists(strPathInut))
								{
									AdicionarArquivo(ObjFilesReturn, strModal, strPathInut);
								}
								else
								{
									if (strPath.Trim() == "")
									{
										if (modelo == 59)
										{
											strPathInut = clsGeralBM.RetornaDiretorioBase()
												+ "CFe\\" + Convert.ToDateTime(strDataRec2).ToString("MM-yyyy") + "\\Dia-" + Convert.ToDateTime(strDataRec2).Day.ToString("00")
												+ "\\Filial-" + nLojaDenegada.ToString("00") + "\\Inutilizados\\CFe" + strProtocoloDenegada + "-Inut."
												+ nCaixa.ToString("000") + ".xml";
										}
										else
										{
											strPathInut = clsGeralBM.RetornaDiretorioBase()
												+ "NFCe\\" + Convert.ToDateTime(strDataRec2).ToString("MM-yyyy") + "\\Dia-" + Convert.ToDateTime(strDataRec2).Day.ToString("00")
												+ "\\Filial-" + nLojaDenegada.ToString("00") + "\\Inutilizados\\NFe" + strProtocoloDenegada + "-InutNFe."
												+ nCaixa.ToString("000") + ".xml";
										}
									}
									if (System.IO.File.Exists(strPathInut))
									{
										AdicionarArquivo(ObjFilesReturn, strModal, strPathInut);
									}
									else
									{
										return false;
									}
								}
							}
						}
						// Denial files follow the same three candidates using the proc_Denegacao
						// log path; a non-blank configured path is simply re-checked unchanged on
						// each attempt.
						if (nStatus == 10)
						{
							strPathDenegada = EvneNex.Util.ResolverPathLogXML(Convert.ToInt32(Empresa.Emp_Codigo), TipoPath.proc_Denegacao, tipoDoc, strChaveNFe);

							if (strPathDenegada.Trim() == "")
							{
								if (modelo == 59)
								{
									strPathDenegada = clsGeralBM.RetornaDiretorioBase()
										+ "CFe\\" + Convert.ToDateTime(strDataRec2).ToString("MM-yyyy") + "\\Dia-" + Convert.ToDateTime(strDataRec2).Day.ToString("00")
										+ "\\Denegados\\CFe" + strChaveNFe + "-Deneg.xml." + nCaixa.ToString("000");
								}
								else
								{
									strPathDenegada = clsGeralBM.RetornaDiretorioBase()
										+ "NFCe\\" + Convert.ToDateTime(strDataRec2).ToString("MM-yyyy") + "\\Dia-" + Convert.ToDateTime(strDataRec2).Day.ToString("00")
										+ "\\Denegados\\NFe" + strChaveNFe + "-DenegNFe.xml." + nCaixa.ToString("000");
								}
							}

							if (System.IO.File.Exists(strPathDenegada))
							{
								AdicionarArquivo(ObjFilesReturn, strModal, strPathDenegada);
							}
							else
							{
								if (strPathDenegada.Trim() == "")
								{
									if (modelo == 59)
									{
										strPathDenegada = clsGeralBM.RetornaDiretorioBase()
											+ "CFe\\" + Convert.ToDateTime(strDataRec2).ToString("MM-yyyy") + "\\Dia-" + Convert.ToDateTime(strDataRec2).Day.ToString("00")
											+ "\\Filial-" + nLojaDenegada.ToString("00") + "\\Denegados\\CFe" + strChaveNFe + "-Deneg.xml." + nCaixa.ToString("000");
									}
									else
									{
										strPathDenegada = clsGeralBM.RetornaDiretorioBase()
											+ "NFCe\\" + Convert.ToDateTime(strDataRec2).ToString("MM-yyyy") + "\\Dia-" + Convert.ToDateTime(strDataRec2).Day.ToString("00")
											+ "\\Filial-" + nLojaDenegada.ToString("00") + "\\Denegados\\NFe" + strChaveNFe + "-DenegNFe.xml." + nCaixa.ToString("000");
									}
								}
								if (System.IO.File.Exists(strPathDenegada))
								{
									AdicionarArquivo(ObjFilesReturn, strModal, strPathDenegada);
								}
								else
								{
									if (strPathDenegada.Trim() == "")
									{
										if (modelo == 59)
										{
											strPathDenegada = clsGeralBM.RetornaDiretorioBase()
												+ "CFe\\" + Convert.ToDateTime(strDataRec2).ToString("MM-yyyy") + "\\Dia-" + Convert.ToDateTime(strDataRec2).Day.ToString("00")
												+ "\\Filial-" + nLojaDenegada.ToString("00") + "\\Denegados\\CFe" + strChaveNFe + "-Deneg."
												+ nCaixa.ToString("000") + ".xml";
										}
										else
										{
											strPathDenegada = clsGeralBM.RetornaDiretorioBase()
												+ "NFCe\\" + Convert.ToDateTime(strDataRec2).ToString("MM-yyyy") + "\\Dia-" + Convert.ToDateTime(strDataRec2).Day.ToString("00")
												+ "\\Filial-" + nLojaDenegada.ToString("00") + "\\Denegados\\NFe" + strChaveNFe + "-DenegNFe."
												+ nCaixa.ToString("000") + ".xml";
										}
									}
									if (System.IO.File.Exists(strPathDenegada))
									{
										AdicionarArquivo(ObjFilesReturn, strModal, strPathDenegada);
									}
									else
									{
										return false;
									}
								}
							}
						}
					}
				}

				
				// Reached only when every qualifying row found all its files.
				return true;
			}
			catch (Exception)
			{
				return false;
			}
		}

		/// <summary>
		/// True for null or empty names and for names with none of Path.GetInvalidFileNameChars; a
		/// name containing '/' fails on any platform.
		/// </summary>
		private static bool ComponenteNomeArquivoValido(string nome)
		{
			return string.IsNullOrEmpty(nome) || nome.IndexOfAny(Path.GetInvalidFileNameChars()) < 0;
		}
	}
}
