/*
 * Retries transmission of one NFC-e identified by store, register, series and number, using an XML
 * file found on disk or rebuilt from stored data. It looks for the file in the pending folder when
 * iTipoArq is 3 and in the contingency folder otherwise. An existing file goes straight to
 * EnviarContingencia or ResolverPendentes. A missing one is first rebuilt through clsRecriar and
 * then sent the same way. Only after a rebuild attempt does it work out a status code and decide
 * between calling ValidaSefazContinuaProcessamento and resetting iquantFalhaSefaz.
 */
using VelleTo;
using TaltaBex;
using System;
using System.Data;
using System.IO;
using System.Linq;
using CydeRo.Entities;
using EvneNex;
using EvneNex.DB;
using EvneNex.Entities.Vendas;
using EvneNex.Model;
using EvneNex.Services;

namespace DorveTo.Model
{
  public partial class MonitorNFCe : EvneNex.Model.BaseModel
  {
    /// <summary>
    /// Returns true only when the send or resolve call succeeds, or when VerificarPendenteChave
    /// rescues a failed pending case. NomeArq is set to the resolved file path even when nothing
    /// exists there. Rejection reasons are appended to StrErros rather than replacing it.
    /// </summary>
    public static bool RecriarXML(int nCaixa, int nLojaNFCe, int iSerieNFCe, long lNumNFCe, 
                                  string StrChaveNFe, string LayoutNFCe, int iTipoArq, ref string StrErros, long lNRV, 
                                  string strDataRec, string Str_xmlProt, double idregistro, ref string NomeArq)
    {
      new ArquivoIni(string.Format("{0}velrivel.ini", clsGeralBM.RetornaDiretorioBaseINI()));
      Empresa Emp = Empresa.LocalizarPorCodigo(nLojaNFCe, false);

      RenneTra.clsGED GED = new RenneTra.clsGED();
      clsRecriar recriar = new clsRecriar();
      wsLinear_arqs Arq_Envio = new wsLinear_arqs();
      bool retorno = false;

      string strSQL = "";
      object excecao = null;

      string chaveAcesso = "";

      TaltaBex.ProcessamentosNFCe ProcessamentosNFCe = new TaltaBex.ProcessamentosNFCe();


      try
      {

        // short.Parse throws on a blank or non-numeric parameter; the outer catch then logs the
        // error and the method returns false.
        string StrTpAmb = DBHelper.LerParametro("PDV_NFCE_TIPO_AMBIENTE", true, nLojaNFCe);
        string strTimeOutWS = DBHelper.LerParametro("PDV_NFCE_TIMEOUT_WS", true, nLojaNFCe);
        clsNFCe NFCe = new clsNFCe(new SefazService(short.Parse(StrTpAmb), 65));
        NFCe.TipoAmbiente = StrTpAmb;
        NFCe.TimeOutTransmissao = strTimeOutWS;


        // A true result here ends the method with false before any file lookup, rebuild or
        // transmission.
        if (Validar_NFCe_Com_Nota_Devulucao(nLojaNFCe, StrChaveNFe))
        {
          return false;
        }
		
		// An empty layout defaults to "4.00", which is only consumed by the rebuild call.
		if (String.IsNullOrEmpty(LayoutNFCe))
		{
			LayoutNFCe = "4.00";
		}

        // The substitution flag is read for store 9999 but the hour limit for the company's own
        // code; both feed ResolverPendentes.
        int cancSUBSTITUICAO = Convert.ToInt32(DBHelper.LerParametro("PDV_NFCE_CANC_SUBSTITUICAO", true, 9999));
        int cancSUBSTITUICAO_horas = Convert.ToInt32(DBHelper.LerParametro("PDV_NFCE_CANC_SUBSTITUICAO_HORAS", true, Convert.ToInt32(Emp.Emp_Codigo)));

        // A zero or negative hour limit falls back to 168 hours.
        if (cancSUBSTITUICAO_horas <= 0)
          cancSUBSTITUICAO_horas = 168;

        string arquivoConfigDllNfe = clsGeralBM.RetornaDiretorioBase();
        NFCe.DefinirAppPath(arquivoConfigDllNfe, "", "0", "", "", clsGeralBM.RetornaDiretorioBaseINI());

        string PastaCont_PEND = "";
        string strDir = "";
        string strBus = "";

        // For store 7 and register 2 this builds folder "...\LJ007" and file name
        // "NFe<key>-Pendente.xml.002"; other types use the CONT folder and the "-ContOff" suffix.
        if (iTipoArq == 3)
        {
          strDir = Path.Combine(Util.GetPathPastaPEND() + @"\LJ" + nLojaNFCe.ToString("000"));
          strBus = "NFe" + StrChaveNFe + "-Pendente.xml." + nCaixa.ToString("000");
        }
        else
        {
          strDir = Path.Combine(Util.GetPathPastaCONT() + @"\LJ" + nLojaNFCe.ToString("000"));
          strBus = "NFe" + StrChaveNFe + "-ContOff.xml." + nCaixa.ToString("000");
        }

        // The search includes subfolders, so copies of the same file name in nested directories
        // are found too.
        string[] files = System.IO.Directory.GetFiles(strDir, strBus, System.IO.SearchOption.AllDirectories);

        // The expected top-level path is kept as the default, so when no file exists the
        // File.Exists checks below fail and the rebuild branch runs.
        NomeArq = Path.Combine(strDir, strBus);

        if (files.Length > 0)
        {
          string[] cstatsValidos = { "9001", "9003", "9005", "9006", "9007", "9008", "9009", "9010", "9011", "9012", "9013", "9014", "9015", "9016", "9017", "9018", "9019", "9020", "9021", "9022" };
          string arqOriginal = NomeArq;
          // The first match whose folder name ends in one of the listed codes is taken, or else
          // the exact top-level path (compared case-insensitively). Matches in any other subfolder
          // are ignored, and the top-level path is used.
          NomeArq = files.Where(x => cstatsValidos.Any(c => Path.GetDirectoryName(x).EndsWith(c)) || string.Equals(x, arqOriginal, StringComparison.OrdinalIgnoreCase)).FirstOrDefault();
          if (NomeArq == null)
          {
            NomeArq = arqOriginal;
          }
        }

        // The send methods receive this folder plus the file name, so a file found in a status
        // subfolder is processed where it lies.
        PastaCont_PEND = Path.GetDirectoryName(NomeArq);

        // A zero ambient value becomes 1 before it is passed to the rebuild.
        int tipoAmb = Convert.ToInt32(DBHelper.LerNome("parametro", "pr_chave = 'PDV_NFCE_TIPO_AMBIENTE'", "pr_valor", "N", ""));
        if (tipoAmb == 0)
          tipoAmb = 1;

        object xMotivo_ctg = null;
        object xMotivo_fd = null;

        // Three routes are possible: an existing contingency file is sent, an existing pending
        // file is resolved, and anything else is rebuilt first.
        if (iTipoArq != 3 && File.Exists(NomeArq))
        {
          // The connection lives only for the send call and is shared by the CydeRoArqs instance
          // created on it.
          using (IDbConnection conn = DBHelper.ConexaoBD(BancoConexao.LinearApi))
          {
            CydeRoArqs arsT = new CydeRoArqs(DateTime.MinValue, conn);
            retorno = NFCe.EnviarContingencia(PastaCont_PEND, true, Emp, "0", true, arsT, Arq_Envio, conn, "", "", "NFe" + StrChaveNFe + "-ContOff.xml." + nCaixa.ToString("000"), ProcessamentosNFCe, GED, ref xMotivo_ctg, null);
          }
        }
        else if (iTipoArq == 3 && File.Exists(NomeArq))
        {
          retorno = NFCe.ResolverPendentes(PastaCont_PEND, Emp, "0", Convert.ToInt32(Emp.Emp_Codigo), Arq_Envio, true, 1, arquivoConfigDllNfe, ProcessamentosNFCe, GED,
                                                         "", Convert.ToBoolean(cancSUBSTITUICAO), "NFe" + StrChaveNFe + "-Pendente.xml." + nCaixa.ToString("000"), cancSUBSTITUICAO_horas, ref xMotivo_fd);
        }
        else // Tenta novamente a transmissão da NFCe
        {
          // On failure the rebuild leaves a result in excecao; its xMotivo and cStat members are
          // read dynamically below.
          if (recriar.RecriarXMLMYSQL(ref StrChaveNFe, ref  excecao, ref chaveAcesso, nLojaNFCe.ToString(), nCaixa.ToString(), iSerieNFCe.ToString(), lNumNFCe.ToString(),
                                      lNRV.ToString(), false, strDataRec, strDataRec, LayoutNFCe, tipoAmb, NomeArq, Str_xmlProt, idregistro, true, false))
          {
            //sleep para o sistema espera o recriar concluir recriando o arquivo na pasta de envio
            System.Threading.Thread.Sleep(500);

            if (iTipoArq == 3)
            {
              retorno = NFCe.ResolverPendentes(PastaCont_PEND, Emp, "0", Convert.ToInt32(Emp.Emp_Codigo), Arq_Envio, true, 1, "", ProcessamentosNFCe, GED,
                                                             "", Convert.ToBoolean(cancSUBSTITUICAO), "NFe" + StrChaveNFe + "-Pendente.xml." + nCaixa.ToString("000"), cancSUBSTITUICAO_horas, ref xMotivo_fd);

              // When the resolver fails, a check by key can still turn the result into true.
              if (!retorno)
                retorno = VerificarPendenteChave(nCaixa, nLojaNFCe, iSerieNFCe, lNumNFCe, StrChaveNFe, LayoutNFCe);
            }
            else
            {
              using (IDbConnection conn = DBHelper.ConexaoBD(BancoConexao.LinearApi))
              {
                CydeRoArqs arsT = new CydeRoArqs(DateTime.MinValue, conn);
                retorno = NFCe.EnviarContingencia(PastaCont_PEND, true, Emp, "0", true, arsT, Arq_Envio, conn, "", "", "NFe" + StrChaveNFe + "-ContOff.xml." + nCaixa.ToString("000"), ProcessamentosNFCe, GED, ref xMotivo_ctg, null);
              }
            }
          }
          else
          {
            retorno = false;

            if (iTipoArq == 3)
              retorno = VerificarPendenteChave(nCaixa, nLojaNFCe, iSerieNFCe, lNumNFCe, StrChaveNFe, LayoutNFCe);

            // The reason is recorded only when no fallback succeeded and the rebuild returned a
            // non-empty message.
            if (!retorno && !string.IsNullOrEmpty(((dynamic)excecao).xMotivo))
            {
              StrErros += ((dynamic)excecao).xMotivo;

              if (clsGeral.IsDate(strDataRec))
              {
                //Atualiza tabela wslinear_arqs
                string motivoSql = string.Format("{0}", ((dynamic)excecao).xMotivo);
                // Backslashes and single quotes are doubled so the message can be embedded in the
                // quoted SQL literal.
                motivoSql = motivoSql.Replace("\\", "\\\\").Replace("'", "''");

                // The table is picked by the receipt date's two-digit month followed by its
                // two-digit year.
                strSQL = "update wslinear" + Convert.ToDateTime(strDataRec).ToString("MMyy") + "_arqs ";
                strSQL += string.Format("set wscstat = {0}, wsxmotivo = '{1}' ", ((dynamic)excecao).cStat, motivoSql);

                // A positive record id updates that row directly. Otherwise the row is matched by
                // store, date, register, series and number, plus rv only when lNRV is positive.
                if (idregistro > 0)
                {
                  strSQL += "where id = " + idregistro.ToString();
                }
                else
                {
                  strSQL += "where loja = " + nLojaNFCe.ToString() + " and data = '" + Convert.ToDateTime(strDataRec).ToString("yyyy-MM-dd") + "' ";
                  strSQL += "and caixa = " + nCaixa.ToString() + " and serie = " + iSerieNFCe.ToString() + " and num_nfce = " + lNumNFCe.ToString();

                  if (lNRV > 0)
                    strSQL += " and rv = " + lNRV.ToString();
                }

                BaseModel.ExecutaQuery(strSQL);
              }
            }
          }

          // -1 means no status was found. A non-zero rebuild status wins. Otherwise the status
          // comes from the result that is the only one filled: the pending result, where
          // infInut.cStat is tried before cStat and read errors are swallowed, or the contingency
          // result.
          int cStatRetorno = -1;

          if (excecao != null && Convert.ToInt32(((dynamic)excecao).cStat) != 0)
          {
            cStatRetorno = Convert.ToInt32(((dynamic)excecao).cStat);
          }
          else if (xMotivo_ctg == null && xMotivo_fd != null)
          {
            try
            {
              cStatRetorno = Convert.ToInt32(((dynamic)xMotivo_fd).infInut.cStat);
            }
            catch
            {
              try
              {
                cStatRetorno = Convert.ToInt32(((dynamic)xMotivo_fd).cStat);
              }
              catch { }
            }
          }
          else if (xMotivo_ctg != null && xMotivo_fd == null)
          {
            cStatRetorno = Convert.ToInt32(((dynamic)xMotivo_ctg).cStat);
          }

          // Statuses 9003, 999 and 0 append the continuation check's text to StrErros. Any other
          // value, including -1, clears the failure counter.
          if (cStatRetorno == 9003 || cStatRetorno == 999 || cStatRetorno == 0)
          {
            StrErros += ValidaSefazContinuaProcessamento();
          }
          else
            iquantFalhaSefaz = 0;
        }
      }
      catch (Exception ex)
      {
        // After an exception the method returns false, but NomeArq keeps whatever path had already
        // been assigned.
        Util.CriarLog(
            "Erro ao Recriar XML: " + ex.Message + " / " + ex.StackTrace,
            "MonitorNFCe",
            "RecriarXML");
        retorno = false;
      }
      finally
      {
        //Liberar Recursos
        recriar = null;
        GED = null;
        Arq_Envio = null;
        ProcessamentosNFCe = null;
      }

      return retorno;
    }


  }
}
