/*
 * Rebuilds and looks up NFC-e files through a web-service layer. ProcessarWSConsulta turns the
 * request's JSON rows into WSRow objects and passes them to ThRecriarArquivosNFCe, which fills
 * objFileRet. WsConsultarChaveNFCe builds a single-note key query with matching filters, hands it
 * to WsTx.ProcessarWSLinear and returns that call's result.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using DorveTo.Controllers;
using EvneNex.Model;

namespace DorveTo.Model
{
    public partial class PainelNFCe
    {

        public bool ProcessarWSConsulta(PainelController.DadosTx dadosTX, ref List<FileParameter> objFileRet)
        {
            // Rows holds a JSON array. There is no try block, so a parse error propagates to the
            // caller.
            var DeserializedRow = Newtonsoft.Json.JsonConvert.DeserializeObject<List<WSRow>>(dadosTX.Rows);

            ThRecriarArquivosNFCe(DeserializedRow, ref objFileRet, true);

            // Returns true whenever deserialization and the rebuild call finish without throwing.
            return true;              
        }

        public bool WsConsultarChaveNFCe(int nCaixa, int nLojaNFCe, string StrChaveNFe, ref object retConsultaChave, ref object retWS, long nNFCe, int nSerie, long RV, string dtData, double idregistro, int tipoArq = 0)
        {
            try
            {
                // Both refs are cleared first, so they stay null if an exception is thrown before
                // ProcessarWSLinear assigns them.
                retConsultaChave = null;
                retWS = null;

                var xmlConsultaChave = new XmlDocument();
                var rowsDictionary = new Dictionary<string, string>();

                var dadosTX = new WsNFCeController.DadosTX();
                dadosTX.Caixa = nCaixa.ToString();
                dadosTX.Loja = nLojaNFCe.ToString();
                dadosTX.ChaveNFCe = StrChaveNFe;
                dadosTX.TipoArquivo = "XML_CONSULTACHAVE";
                dadosTX.SerieNFCe = nSerie.ToString();
                // Setting start and end to the same number limits the range to one note.
                dadosTX.NumINI = nNFCe.ToString();
                dadosTX.NumFIM = nNFCe.ToString();
                dadosTX.RV = RV;
                // strData is set only when dtData parses as a date. Otherwise the date filters
                // below receive the field's unchanged value.
                if (EvneNex.Util.IsDate(dtData)) dadosTX.strData = Convert.ToDateTime(dtData).ToString("yyyy-MM-dd");

                dadosTX.iTipoArq = tipoArq;
                dadosTX.idregistro = idregistro;


                // Preenchimento dos filtros de origem dos arquivos
                var filCaixa = new List<int>();
                var filSerie = new List<int>();
                var filCons = new List<int>();
                var filtro = new WSFiltros();
                {
                    filCaixa.Add(Convert.ToInt32(dadosTX.Caixa));
                    filtro.caixa = filCaixa;
                    filSerie.Add(Convert.ToInt32(dadosTX.SerieNFCe));
                    filtro.serie = filSerie;
                    filtro.loja = dadosTX.Loja;

                    // Using the same date for start and end makes the filter cover a single day.
                    filtro.dataInicio = dadosTX.strData;
                    filtro.dataFinal = dadosTX.strData;

                    // An nNFCe above int.MaxValue throws OverflowException here, which the catch
                    // turns into false.
                    filtro.numeroInicial = Convert.ToInt32(dadosTX.NumINI);
                }
                dadosTX.filtros = filtro;

                return WsTx.ProcessarWSLinear(dadosTX, ref rowsDictionary, ref retConsultaChave, ref retWS);
                
            }
            catch (Exception er)
            {
                EvneNex.Util.CriarLog("Erro ao consultar chave: " + er.Message + " / " + er.StackTrace, "PainelNFCe", "WsConsultarChaveNFCe");
                return false;
            }
        }
    }
}
