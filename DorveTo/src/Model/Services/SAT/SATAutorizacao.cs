/*
 * Handles an authorized SAT coupon in three steps that the caller runs in order. First it saves
 * the XML under a month/day/branch folder. Next it parses the XML into a wsLinear_arqs record in a
 * table chosen from the access key. Finally it optionally hands the XML to CFe processing
 * according to a per-store parameter. The DTO is shared and mutated along the way: GravarWSArqs
 * may replace DataMovimentacao and Serie, and GravarLogCFe then uses the replaced date.
 */
using System;
using System.Xml;
using GalnoNor.Metodos;
using TaltaBex;
using TaltaBex.Model.Enum;
using Microsoft.SqlServer.Server;
using DorveTo.DTO;
using DorveTo.Interfaces.SAT;
using EvneNex;
using EvneNex.DB;
using EvneNex.Entities.Vendas;
using EvneNex.Model;

namespace DorveTo.Model.Services.SAT
{
    public class SATAutorizacao : IProcessamentoSAT
    {
        public bool SalvarXML(WsSATDto _satDTO)
        {
            try
            {

                // An empty XML returns false without creating any folder.
                if (String.IsNullOrEmpty(_satDTO.XMLEfetivo))
                    return false;

                if (_satDTO.ChaveAcesso != null && _satDTO.ChaveAcesso.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0)
                    throw new ArgumentException("Chave de acesso inválida para nome de arquivo.");

                // The folder is built as base\CFe\MM-yyyy\Dia-dd\Filial- plus the store number
                // with at least two digits. Store 7 gives Filial-07, and store 123 gives
                // Filial-123.
                string dir = clsGeralBM.RetornaDiretorioBase() + @"CFe" + @"\" + DateTime.Now.ToString("MM-yyyy") + @"\" + @"Dia-" + DateTime.Now.Day.ToString("00") + @"\" + @"Filial-" + _satDTO.Loja.ToString("00");

                Util.ValidaPath(System.IO.Path.GetDirectoryName(dir));

                if (!System.IO.Directory.Exists(dir))
                    System.IO.Directory.CreateDirectory(dir);

                return Util.SalvarXML(_satDTO.XMLEfetivo, dir + @"\" + "CFe" + _satDTO.ChaveAcesso + ".xml." + _satDTO.Caixa.ToString("000"));

            }
            catch (Exception)
            {
                throw;
            }
        }
        public bool GravarWSArqs(WsSATDto _satDTO)
        {
            try
            {
                wsLinear_arqs _arqs = new wsLinear_arqs();

                XmlDocument _doc = new XmlDocument();

                decimal _valor = 0;
                string _vCPFCNPJ = "";
                string _hEmi = "";
                string _nChave = _satDTO.ChaveAcesso;

                #region Tag Conteúdo
                _doc.LoadXml(_satDTO.XMLEfetivo);
                // The coupon total is read from the text of the first vCFe element.
                _valor = Convert.ToDecimal(Util.gVgPt(_doc.GetElementsByTagName("vCFe").Item(0).ChildNodes.Item(0).InnerText, true));
                _hEmi = _doc.GetElementsByTagName("hEmi").Item(0).ChildNodes.Item(0).InnerText;
                if (String.IsNullOrEmpty(_hEmi))
                    _hEmi = DateTime.Now.ToString("HH:mm:ss");
                else
                    _hEmi = _hEmi.Substring(0, 2) + ":" + _hEmi.Substring(2, 2) + ":" + _hEmi.Substring(4, 2);
                #endregion

                // Without a dest element that has children, the CPF/CNPJ stays an empty string.
                if (_doc.GetElementsByTagName("dest").Count > 0 && _doc.GetElementsByTagName("dest").Item(0).HasChildNodes)
                {
                    _vCPFCNPJ = _doc.GetElementsByTagName("dest").Item(0).ChildNodes.Item(0).InnerText;
                }

                // A movement date that fails to parse or falls before the year 2000 is replaced by
                // the sale date on the shared DTO itself.
                if (!Util.IsDate(_satDTO.DataMovimentacao.ToString()) || Convert.ToInt32(_satDTO.DataMovimentacao.ToString("yyyy")) < 2000)
                    _satDTO.DataMovimentacao = _satDTO.DataVenda;

                // A series of zero falls back to the register number.
                if (_satDTO.Serie == 0)
                    _satDTO.Serie = _satDTO.Caixa;

                // Characters 2-3 and 4-5 of the key are read as year and month to build 01/MM/yy,
                // parsed with the current culture, which picks the monthly table.
                _arqs.NomeTabela = _arqs.CriarTabelaWsLinear(Convert.ToDateTime("01/" + _nChave.Substring(4, 2) + "/" + _nChave.Substring(2, 2)));
                _arqs.data = _satDTO.DataVenda.ToString("yyyy-MM-dd");
                _arqs.datamov = _satDTO.DataMovimentacao.ToString("yyyy-MM-dd");
                _arqs.hora = _hEmi;
                _arqs.NomeArq = "XML_NORMAL";
                _arqs.caixa = _satDTO.Caixa;
                _arqs.serie = _satDTO.Serie;
                _arqs.loja = _satDTO.Loja;
                _arqs.cpfcnpj = _vCPFCNPJ;
                // These fixed values mark the record as a normally transmitted, authorized coupon
                // with status 100.
                _arqs.tipo_arq = 1;
                _arqs.info_arq = "XML Transmissão normal";
                _arqs.status_arq = 1;
                _arqs.ChaveNFe = _nChave;
                _arqs.rv = _satDTO.NumeroRV;
                _arqs.num_nfce = _satDTO.NumeroCFe;
                _arqs.WsCstat = 100;
                _arqs.WsxMotivo = "Autorizado o uso do CFe";
                _arqs.check_Rx = 1;
                _arqs.VlrNFCe = _valor;

                if (!String.IsNullOrEmpty(_satDTO.XMLEfetivo))
                {
                    _arqs.XMLNFCE = clsGeral.ReadStringByteArray(_satDTO.XMLEfetivo);
                }
                _arqs.DataHora_rec_ws = DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss");
                _arqs.cod_mod = System.Convert.ToInt32(_doc.GetElementsByTagName("mod").Item(0).ChildNodes.Item(0).InnerText);

                // The id is looked up by access key in the same monthly table before Gravar runs.
                _arqs.id = _arqs.RetoronaIDporChave(_nChave, _arqs.NomeTabela);

                return _arqs.Gravar(true);
            }
            catch (Exception)
            {
                throw;
            }
        }
        public bool GravarLogCFe(WsSATDto _satDTO)
        {
            try
            {
                // A parameter value of 0 is treated as 3. Only 1 and 3 trigger CFe processing, and
                // any other value skips it while the method still returns true.
                int _nfceAplObtemNF = (Convert.ToInt32(DBHelper.LerParametro("NFCE_APLICACAO_PROCESSA_XML", true, _satDTO.Loja)));
                if (_nfceAplObtemNF == 0) _nfceAplObtemNF = 3;

                if (_nfceAplObtemNF == 1 || _nfceAplObtemNF == 3)
                {
                    ProcessamentosCFe _processaCNFE2 = new ProcessamentosCFe();
                    _processaCNFE2.Processar_CFe(_satDTO.XMLEfetivo, TipoXMLEnum.ProcCFe, _satDTO.NumeroRV, _satDTO.Loja, _satDTO.Caixa, _satDTO.DataMovimentacao.ToString("yyyy-MM-dd"), "00", true);
                }

                return true;
            }
            catch (Exception)
            {
                throw;
            }

        }
    }
}
