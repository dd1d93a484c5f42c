/*
 * Locates, loads and queries the stored NFC-e and CF-e XML files used when recreating a sale's
 * documents. EncontraPathRecriarNormal first asks EvneNex.Util for a logged path. Only when that
 * comes back blank does it build folder paths from the date, store and till, checking each
 * candidate with clsGeral.ValidarProtocoloAssinaturaXML. AdicionarArquivo loads a found file into
 * a FileParameter list. EncontraDataFim and Filtros_WSLinearArqs both query the monthly table
 * named wslinear + MM + yy + _arqs, where the month and year come from a date string.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using EvneNex.Model;
using static EvneNex.Model.Enums;

namespace DorveTo.Model
{
    public partial class PainelNFCe
    {
        WsNFCe WsTx = new WsNFCe();
        #region EncontraPathRecriarNormal

        /// <summary>
        /// Returns a path even when no file was found or validated, so callers must still check the
        /// file themselves.
        /// </summary>
        private string EncontraPathRecriarNormal(CodigoModelo modelo, string strDataRec, string StrChaveNFe, int nCaixa, WSRow row, Empresa empresa)
        {
            var StrPathFile = "";
            // Any model other than NFCe is looked up as CFe here, though the fallback below
            // separates only SAT from the rest.
            TipoDocumento td = (modelo == CodigoModelo.NFCe ? TipoDocumento.NFCe : TipoDocumento.CFe);
            StrPathFile = EvneNex.Util.ResolverPathLogXML(Convert.ToInt32(empresa.Emp_Codigo), TipoPath.ProcNFe, td, StrChaveNFe);
            // A non-blank logged path is returned as it is, without the existence and validation
            // checks used for the fallbacks.
            if (StrPathFile.Trim() == "")
            {
                // Folder layout is MM-yyyy\Dia-DD under the base directory. Till 7 gives the file
                // suffix ".007". SAT files are named CFe<key>.xml and the others
                // NFe<key>-procNFe.xml. Convert.ToDateTime throws if strDataRec cannot be parsed.
                if (modelo == CodigoModelo.SAT)
                {
                    StrPathFile = clsGeralBM.RetornaDiretorioBase() + @"CFe\" + Convert.ToDateTime(strDataRec).ToString("MM-yyyy") +
                   @"\" + "Dia-" + Convert.ToDateTime(strDataRec).Day.ToString("00") + "\\CFe" + StrChaveNFe + ".xml." + nCaixa.ToString("000");
                }
                else
                {
                    StrPathFile = clsGeralBM.RetornaDiretorioBase() + @"NFCe\" + Convert.ToDateTime(strDataRec).ToString("MM-yyyy") +
                    @"\" + "Dia-" + Convert.ToDateTime(strDataRec).Day.ToString("00") + "\\NFe" + StrChaveNFe + "-procNFe.xml." + nCaixa.ToString("000");
                }
                // ValidarProtocoloAssinaturaXML takes the path by ref, so the path returned here
                // may differ from the one just built.
                if (File.Exists(StrPathFile))
                    if (clsGeral.ValidarProtocoloAssinaturaXML(WSStatus.Retransmitir, ref StrPathFile, row, empresa, modelo))
                        return StrPathFile;

                //caso o arquivo não exista, procurar na pasta Filial
                if (modelo == CodigoModelo.SAT)
                {
                    // The second candidate adds a Filial folder from row.nLojaNFCe with two
                    // digits, so store 3 gives Filial-03.
                    StrPathFile = clsGeralBM.RetornaDiretorioBase() + @"CFe\" + Convert.ToDateTime(strDataRec).ToString("MM-yyyy") +
                   @"\" + "Dia-" + Convert.ToDateTime(strDataRec).Day.ToString("00") + @"\Filial-" + row.nLojaNFCe.ToString("00") + @"\CFe" + StrChaveNFe + ".xml." + nCaixa.ToString("000");
                }
                else
                {
                    StrPathFile = clsGeralBM.RetornaDiretorioBase() + @"NFCe\" + Convert.ToDateTime(strDataRec).ToString("MM-yyyy") +
                    @"\" + "Dia-" + Convert.ToDateTime(strDataRec).Day.ToString("00") + @"\Filial-" + row.nLojaNFCe.ToString("00") + @"\NFe" + StrChaveNFe + "-procNFe.xml." + nCaixa.ToString("000");
                }
                if (File.Exists(StrPathFile))
                    if (clsGeral.ValidarProtocoloAssinaturaXML(WSStatus.Retransmitir, ref StrPathFile, row, empresa, modelo))
                        return StrPathFile;

                //se ainda não encontrou, retorna o caminho da pasta Filial
                if (modelo == CodigoModelo.SAT)
                {
                    // Neither candidate validated, so the Filial path is rebuilt and returned as
                    // the default.
                    StrPathFile = clsGeralBM.RetornaDiretorioBase() + @"CFe\" + Convert.ToDateTime(strDataRec).ToString("MM-yyyy") +
                   @"\" + "Dia-" + Convert.ToDateTime(strDataRec).Day.ToString("00") + @"\Filial-" + row.nLojaNFCe.ToString("00") + @"\CFe" + StrChaveNFe + ".xml." + nCaixa.ToString("000");
                }
                else
                {
                    StrPathFile = clsGeralBM.RetornaDiretorioBase() + @"NFCe\" + Convert.ToDateTime(strDataRec).ToString("MM-yyyy") +
                    @"\" + "Dia-" + Convert.ToDateTime(strDataRec).Day.ToString("00") + @"\Filial-" + row.nLojaNFCe.ToString("00") + @"\NFe" + StrChaveNFe + "-procNFe.xml." + nCaixa.ToString("000");
                }
            }
            return StrPathFile;
        }
        #endregion
        #region EncontraDataFim
        /// <summary>
        /// Looks up the next note number (lNumNfce + 1) with the same till, store, series and rv.
        /// It returns that note's date as dd/MM/yyyy from the first row whose tipo_arq is 2.
        /// Otherwise it returns sData unchanged. The table is chosen by sData's month, so a next
        /// note stored under another month is not found.
        /// </summary>
        private static string EncontraDataFim(string sData, long lNumNfce, int sCaixa, int sLoja, int sSerie, long sRV)
        {
            DataTable dtRegistros = BaseModel.ExecutaQueryDT("select * from wslinear" + Convert.ToDateTime(sData).ToString("MM") +
                                                              Convert.ToDateTime(sData).ToString("yy") + "_arqs " +
                                                              string.Format("where num_nfce = {0} and caixa = {1} and loja = {2} and serie = {3} and rv = {4}", lNumNfce + 1L, sCaixa, sLoja, sSerie, sRV));
            foreach (DataRow linha in dtRegistros.Rows)
            {
                if (linha["tipo_arq"].ToString() == "2") // Enviado e Processado
                {
                    return Convert.ToDateTime(linha["data"].ToString()).ToString("dd/MM/yyyy");
                }
            }
            return sData;
        }
        #endregion
        /// <summary>
        /// Reads the whole file as text. The last four characters of the path, such as ".007", are
        /// cut off before the name is extracted. ExtensaoCaixa is then appended unless the name
        /// already ends with it.
        /// </summary>
        private static void AdicionarArquivo(List<FileParameter> ObjFilesReturn, string ExtensaoCaixa, string StrPathFile)
        {
            FileParameter ObjFile = new FileParameter();
            using (StreamReader sr = new StreamReader(StrPathFile))
            {
                ObjFile.File = sr.ReadToEnd();
            }
            ObjFile.FileName = clsGeral.ExtraiNome(StrPathFile.Substring(0, StrPathFile.Length - 4));
            if (EvneNex.Util.Right(ObjFile.FileName, 4) != ExtensaoCaixa)
                ObjFile.FileName += ExtensaoCaixa;
            ObjFile.ContentType = "application/octet-stream";
            ObjFilesReturn.Add(ObjFile);
        }

        #region Filtros_WSLinearArqs
        /// <summary>
        /// Builds the select over the monthly table. ID above zero replaces every other filter.
        /// Empty strings skip their filter, and an rv of "0" is also skipped. Convert.ToInt64
        /// throws on non-numeric input.
        /// </summary>
        private bool Filtros_WSLinearArqs(string sLoja, string sCaixa, string sSerie, string sNF, string sRV,
                                                    string sDataInicio, string sDataFinal, double ID, out string csql, out string sCriterio)
        {
            try
            {
                sCriterio = "";
                if (ID > 0)
                {
                    sCriterio = sCriterio + " and id = " + ID;
                }
                else
                {
                    if (sCaixa != "")
                    {
                        sCriterio = sCriterio + " and caixa = " + Convert.ToInt64(sCaixa);
                    }
                    if (sSerie != "")
                    {
                        sCriterio = sCriterio + " and serie = " + Convert.ToInt64(sSerie);
                    }
                    if (sNF != "")
                    {
                        sCriterio = sCriterio + " and num_nfce = " + Convert.ToInt64(sNF);
                    }
                    if (sRV != "" && sRV != "0")
                    {
                        sCriterio = sCriterio + " and rv = " + Convert.ToInt64(sRV);
                    }
                    if (sLoja != "")
                    {
                        sCriterio = sCriterio + " and loja = " + Convert.ToInt64(sLoja);
                    }
                    // A range is used only when both dates are given and differ. Otherwise only
                    // the start date is matched exactly, and a lone end date is ignored.
                    if (sDataInicio != "" && sDataFinal != "" && sDataInicio != sDataFinal)
                    {
                        sCriterio = sCriterio + " and data between '" + Convert.ToDateTime(sDataInicio).ToString("yyyy-MM-dd")
                                                                      + "' and '" + Convert.ToDateTime(sDataFinal).ToString("yyyy-MM-dd") + "'";
                    }
                    else
                    {
                        if (sDataInicio != "")
                            sCriterio = sCriterio + " and data = '" + Convert.ToDateTime(sDataInicio).ToString("yyyy-MM-dd") + "'";
                    }
                }
                if (sCriterio != "")
                {
                    // The "1=1" prefix lets each appended clause start with " and".
                    sCriterio = "where 1=1" + sCriterio;
                }
                // The table name comes from sDataInicio even when filtering by ID, so that date is
                // always needed. An empty string makes Convert.ToDateTime throw.
                csql = "select * from wslinear" + Convert.ToDateTime(sDataInicio).ToString("MM")
                                                + Convert.ToDateTime(sDataInicio).ToString("yy") + "_arqs " + sCriterio;
                return true;
            }
            catch (Exception)
            {
                // Exceptions propagate unchanged, and the out values are never seen by the caller.
                throw;
            }
        }
        #endregion
    }
}
