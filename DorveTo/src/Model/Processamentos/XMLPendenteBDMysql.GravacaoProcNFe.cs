/*
 * Fills a CydeRoArqs record from a parsed NFC-e XML and saves it. The record's fields come from
 * the dynamic object's emission date, total, recipient and access key, plus the caixa number from
 * the file name or the additional info text. It stops with false and an error message when the
 * caixa can't be found or the fiscal period is closed. It returns true only if the record can be
 * found again after insert or update.
 */
using System;

using System.IO;
using System.Linq;

using System.Xml;

using CydeRo.Entities;
using EvneNex;
using EvneNex.Model;

namespace DorveTo.Model.Processamentos
{
    public static partial class XMLPendenteBDMysql
    {
        private static bool GravarWSArqs_procNFe(string _strXML, XmlDocument _xmlDoc, dynamic _objXML, FileInfo _arquivo, ref CydeRoArqs _wsArqs, string _cod_sit, ref string _erros)
        {
            try
            {
                string strCpfCnpj = "";

                int _idCaixa;

                string strXML;

                decimal vlrNFe;

                vlrNFe = 0;

                // If the file name doesn't end in three digits, the caixa is read from infCpl. For
                // "PDV: 007", the index of "PDV:" plus 5 skips "PDV: ", so "007" gives 7.
                if (!int.TryParse(_arquivo.Name.Right(3), out _idCaixa) && _idCaixa.Equals(0))
                {
                    strXML = _objXML.NFe.infNFe.infAdic.infCpl;

                    if (!int.TryParse(strXML.Substring((strXML.IndexOf("PDV:") + 5), 3), out _idCaixa))
                    {
                        _erros = "Arquivo " + _arquivo.Name + " não possui no final extensão com número do caixa formatado com 3 digitos";
                        Util.CriarLog("Arquivo " + _arquivo.Name + " não possui no final extensão com número do caixa formatado com 3 digitos (exemplo 001), não será processado nas tabelas do WS");
                        return false;
                    }
                }

                // Drops the first three characters of Id and keeps the key, which is sliced below.
                strXML = _objXML.NFe.infNFe.Id.Substring(3);

                _wsArqs.Caixa = _idCaixa;

                // Formatting to yyyy-MM-dd and converting back keeps only the calendar day of
                // dhEmi.
                _wsArqs.Data = Convert.ToDateTime(DateTime.Parse((string)_objXML.NFe.infNFe.ide.dhEmi, null, System.Globalization.DateTimeStyles.RoundtripKind).ToString("yyyy-MM-dd"));

                _wsArqs.Datamov = _wsArqs.Data;

                if (Util.PossuiFechamentoFiscal(_wsArqs.Loja, Convert.ToDateTime(_wsArqs.Data)))
                {
                    _erros = "Arquivo " + _arquivo.Name + " com período de fechamento Fiscal. Para processar o arquivo reabra o período Fiscal no DorvaTro.";
                    Util.CriarLog(_erros);
                    return false;
                }

                try
                {
                    // In a yyyy-MM-ddTHH:mm:ss timestamp, characters 11 to 18 are the time. A
                    // short or missing value throws and falls back to the current time.
                    _wsArqs.Hora = _objXML.NFe.infNFe.ide.dhEmi.Substring(11, 8);

                    if (string.IsNullOrEmpty(_wsArqs.Hora))
                    {
                        _wsArqs.Hora = DateTime.Now.ToString("HH:mm:ss");
                    }
                }
                catch
                {
                    _wsArqs.Hora = DateTime.Now.ToString("HH:mm:ss");
                }

                // vNF is parsed with pt-BR culture rules.
                vlrNFe = Convert.ToDecimal(_objXML.NFe.infNFe.total.ICMSTot.vNF, System.Globalization.CultureInfo.GetCultureInfo("pt-BR"));

                if (_objXML.NFe.infNFe.dest != null)
                {
                    if (_objXML.NFe.infNFe.dest.CPF != null)
                    {
                        strCpfCnpj = _objXML.NFe.infNFe.dest.CPF;
                    }

                    // CNPJ is checked after CPF, so it wins when both are present.
                    if (_objXML.NFe.infNFe.dest.CNPJ != null)
                    {
                        strCpfCnpj = _objXML.NFe.infNFe.dest.CNPJ;
                    }
                }

                _wsArqs.Cpfcnpj = strCpfCnpj;

                _wsArqs.VlrNFCe = vlrNFe;

                _wsArqs.ChaveNFe = strXML;

                // Fixed slices of the key: characters 35 to 42 go to Rv, 25 to 33 to the number,
                // and 22 to 24 to the series.
                _wsArqs.Rv = Convert.ToInt32(strXML.Substring(35, 8));

                _wsArqs.Num_Nfce = Convert.ToInt32(strXML.Substring(25, 9));

                _wsArqs.Serie = Convert.ToInt32(strXML.Substring(22, 3));

                _wsArqs.NFeDevol = Util.RetNFeDevol(_wsArqs.Loja, _cod_sit, _wsArqs.ChaveNFe, _wsArqs.Data.Value.ToString("yyyy-MM-dd"), _wsArqs.Rv.ToString(), _wsArqs.Caixa.ToString());

                _wsArqs.Check_Rx = 1;
                
                // The XML bytes are stored only when both the signature and the protocol check
                // pass.
                if (Util.VerificarAssinaturaXML(_xmlDoc, CodigoModelo.NFCe) && Util.VerificarProtocoloXML(WSStatus.Status, _xmlDoc, CodigoModelo.NFCe))
                {
                    _wsArqs.XMLNFCE = clsGeral.ReadStringByteArray(_strXML);
                }

                // Finding an existing row first and copying its Id, or 0 if none, lets the save
                // update that row rather than add a second one.
                int idExistente = (_wsArqs.Buscar().FirstOrDefault()?.Id) ?? 0;

                _wsArqs.Id = idExistente;

                _wsArqs.InserirOuAtualizarDiferencas();

                // A later search confirms that the save took effect.
                if (_wsArqs.Buscar().Any())
                {
                    return true;
                }

                return false;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
