/*
 * Runs a web-service status query for one branch and turns the reply into a readable message in
 * sRetorno. WsStatusWS sends a request dictionary through processarConsutlasSG, deserializes the
 * returned XML into retConsStatServ, and builds the text from UF, cStat and xMotivo; it returns
 * true only when cStat is "107".
 */
using System;
using System.Collections.Generic;
using System.Net.NetworkInformation;
using RenveLio;
using ZenriVan;
using Microsoft.VisualBasic;
using Newtonsoft.Json.Serialization;
using Newtonsoft.Json;
using EvneNex;
using LinearEstruturaXML.NFE.BaseNF.Servicos.Status;
using LinearEstruturaXML.NFE.Utils;

namespace CydeRo.Model
{
    public partial class clsGeralPainel
    {
		/// <summary>
		/// Filial defaults to 1 and is sent as the "Loja" entry; any exception anywhere in the
		/// method yields false.
		/// </summary>
		public static bool WsStatusWS(ref string sRetorno, int Filial = 1)
		{
			try
			{
				Dictionary<string, string> processConfig = new Dictionary<string, string>();
				dynamic retorno = null;
				dynamic resEnvio = null;
				dynamic retstatServ = null;

				processConfig.Add("XMLEnvio", "");
				processConfig.Add("Loja", Filial.ToString());
				processConfig.Add("XMLTagLinear", "");
				processConfig.Add("TipoArquivo", "XML_STATUSWS");
				processConfig.Add("Ano", "");

				// Fills retorno and resEnvio by reference; resEnvio stays null when no reply came
				// back.
				clsGeralPainel.processarConsutlasSG(processConfig, ref retorno, ref resEnvio, "WsNFCe", "");

				if (resEnvio != null)
				{
					if (!String.IsNullOrEmpty(resEnvio.XmlRetorno))
					{
						try
						{
							retstatServ = FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.Servicos.Status.retConsStatServ>(resEnvio.XmlRetorno);
						}
						catch (Exception)
						{
							// If the XML cannot be parsed, the dynamic retorno object is used in
							// its place.
							retstatServ = retorno;
						}

						if (retstatServ != null)
						{
							if (!String.IsNullOrEmpty(retstatServ.cUF))
							{
								sRetorno = "Retorno Sefaz UF: " + retstatServ.cUF+"\r\n";
							}
							else
							{
								sRetorno = "Retorno: \r\n";
							}

							var cstatServ = retstatServ.cStat.ToString();
							// A cStat of "0" is left out of the message.
							if (!String.IsNullOrEmpty(cstatServ) && cstatServ != "0")
							{
								sRetorno += "cStat: " + cstatServ+"\r\n";
							}

							if(!String.IsNullOrEmpty(retstatServ.xMotivo)){
								sRetorno += retstatServ.xMotivo;
							}
							else
							{
								// An empty xMotivo replaces the whole text, dropping the UF and
								// cStat lines built above.
								sRetorno = "Não houve resposta da consulta. Verifique se o Servidor WSLinear está ativo, e a SEFAZ autorizadora disponível.";
							}

						}
						else
						{
							sRetorno = "Não houve resposta da consulta. Verifique se o Servidor WSLinear está ativo, e a SEFAZ autorizadora disponível.";
						}
					}
					else
					{
						// With no XmlRetorno, the raw RetXML text is shown as it is.
						sRetorno = resEnvio.RetXML;
					}
				}
				else
				{
					sRetorno = "Não houve resposta da consulta. Verifique se o Servidor WSLinear está ativo, e a SEFAZ autorizadora disponível.";
				}
				
				// If retstatServ is still null here, reading cStat throws and the outer catch
				// returns false.
				if (!String.IsNullOrEmpty(retstatServ.cStat.ToString()))
				{
					if (retstatServ.cStat.ToString() == "107")
						return true;
					else
						return false;
				}
				return false;
			}
			catch(Exception){
				return false;
			}
		}
    }
}
