/*
 * Exports XML documents to a folder. It first asks RecuperarXML_BD for the files matching the
 * requested items. When that leaves the list null, it falls back to a JSON request of type
 * "WSCONS_EXPORTNFCE" through processarConsutlasSG. It then writes each returned FileParameter's
 * content as a text file, stores the last written path in the shared strPathFile, and turns any
 * exception into a false result.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Serialization;
using System.Windows.Forms;
using System.Data.SqlClient;

using EvneNex.Model;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;
using System.Net.Http;
using System.Net.Http.Headers;

namespace CydeRo.Model
{
    public partial class clsGeralPainel
    {
       
        /// <summary>
        /// Returns true when at least one file is written, except in the single-item case checked
        /// at the end. Returns false when nothing is returned or anything throws.
        /// </summary>
        public static bool WSExportarArquivosXML(dynamic WSCons, string strPthDest, bool PermiteExtensaoCaixa = true, bool apenasXMLCancelado = false) 
        {
            dynamic LstPainelWS = null;
            dynamic apagar = null;
            try
            {
                Dictionary<string, string> dicDados;

                // Only a null list, not an empty one, triggers the fallback request below.
                RecuperarXML_BD(ref LstPainelWS, WSCons, apenasXMLCancelado);
                if (LstPainelWS == null)
                {

                    string JsonObj = JsonConvert.SerializeObject(WSCons);

                    dicDados = new Dictionary<string, string>();
                    dicDados.Add("TipoArquivo", "WSCONS_EXPORTNFCE");
                    dicDados.Add("Rows", JsonObj);

                    processarConsutlasSG(dicDados, ref LstPainelWS, ref apagar, "Painel", "");
                }



                if (LstPainelWS != null && LstPainelWS.Count > 0)
                {
                    foreach (var item in LstPainelWS)
                    {
                        FileParameter fTemp = (FileParameter)item;
                        string caminhoArquivo = "";

                        if(PermiteExtensaoCaixa)
                            caminhoArquivo = string.Format(strPthDest + @"\{0}", fTemp.FileName);
                        else
                        {
                            
                            // The last three characters must parse as an int. For example,
                            // "nota.xml.001" gives 1, so ".001" is cut and "nota.xml" is written.
                            // A non-numeric ending throws, and the catch returns false.
                            if (int.Parse(fTemp.FileName.Substring(fTemp.FileName.Length-3)) > 0)                            
                                caminhoArquivo = string.Format(strPthDest + @"\{0}", fTemp.FileName.Substring(0, fTemp.FileName.Length - 4));
                        }                            
                            

                        using (StreamWriter objEscritor = new StreamWriter(caminhoArquivo))
                        {
                            objEscritor.WriteLine(fTemp.File);
                        }


                        // This is overwritten on each pass, so only the last file's path remains
                        // afterwards.
                        strPathFile = caminhoArquivo;
                    }

                    // With exactly one requested item whose Status_arq is 2, fewer than two
                    // returned files counts as failure even though files were written.
                    if (WSCons.Count == 1 && WSCons[0].Status_arq == 2)
                    {
                        if (LstPainelWS.Count < 2)
                            return false;
                    }

                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                return false;
            }
        }
    }

}
