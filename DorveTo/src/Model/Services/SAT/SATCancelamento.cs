using System;
using System.Xml;
using TaltaBex;
using TaltaBex.Model.Enum;
using DorveTo.DTO;
using DorveTo.Interfaces.SAT;
using EvneNex;
using EvneNex.DB;
using EvneNex.Entities.Vendas;
using EvneNex.Model;

namespace DorveTo.Model.Services.SAT
{
    /// <summary>
    /// The three steps for a cancelled coupon, in the order SATAutorizacao runs them for an
    /// authorized one: the cancellation XML is saved beside the coupons of the day, the coupon's
    /// row in the month table is marked cancelled, and the CFe log processes the cancellation.
    /// Each one rethrows, which leaves the pending handling to the caller.
    /// </summary>
    public class SATCancelamento : IProcessamentoSAT
    {
        /// <summary>
        /// Returns false without writing anything when there is no cancellation XML.
        /// </summary>
        public bool SalvarXML(WsSATDto _satDTO)
        {
            if (String.IsNullOrEmpty(_satDTO.XMLCancelado))
                return false;

            if (_satDTO.ChaveAcesso != null && _satDTO.ChaveAcesso.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0)
                throw new ArgumentException("Chave de acesso inválida para nome de arquivo.");

            // Same folder as the authorized coupons, in its Cancelamentos subfolder.
            string dir = clsGeralBM.RetornaDiretorioBase() + @"CFe" + @"\" + DateTime.Now.ToString("MM-yyyy") + @"\" + @"Dia-" + DateTime.Now.Day.ToString("00") + @"\" + @"Filial-" + _satDTO.Loja.ToString("00") + @"\Cancelamentos";

            Util.ValidaPath(System.IO.Path.GetDirectoryName(dir));

            if (!System.IO.Directory.Exists(dir))
                System.IO.Directory.CreateDirectory(dir);

            return Util.SalvarXML(_satDTO.XMLCancelado, dir + @"\" + "CFe" + _satDTO.ChaveAcesso + ".xml." + _satDTO.Caixa.ToString("000"));
        }

        /// <summary>
        /// Writes the coupon's row as cancelled (status_arq 2), keeping the id of the row already
        /// stored for the key, so an authorized coupon is updated rather than repeated.
        /// </summary>
        public bool GravarWSArqs(WsSATDto _satDTO)
        {
            wsLinear_arqs _arqs = new wsLinear_arqs();
            XmlDocument _doc = new XmlDocument();
            string _nChave = _satDTO.ChaveAcesso;

            _doc.LoadXml(_satDTO.XMLCancelado);
            decimal _valor = Convert.ToDecimal(Util.gVgPt(_doc.GetElementsByTagName("vCFe").Item(0).ChildNodes.Item(0).InnerText, true));
            string _hEmi = _doc.GetElementsByTagName("hEmi").Item(0)?.InnerText;
            if (String.IsNullOrEmpty(_hEmi))
                _hEmi = DateTime.Now.ToString("HH:mm:ss");
            else
                _hEmi = _hEmi.Substring(0, 2) + ":" + _hEmi.Substring(2, 2) + ":" + _hEmi.Substring(4, 2);

            if (!Util.IsDate(_satDTO.DataMovimentacao.ToString()) || Convert.ToInt32(_satDTO.DataMovimentacao.ToString("yyyy")) < 2000)
                _satDTO.DataMovimentacao = _satDTO.DataVenda;

            if (_satDTO.Serie == 0)
                _satDTO.Serie = _satDTO.Caixa;

            _arqs.NomeTabela = _arqs.CriarTabelaWsLinear(Convert.ToDateTime("01/" + _nChave.Substring(4, 2) + "/" + _nChave.Substring(2, 2)));
            _arqs.data = _satDTO.DataVenda.ToString("yyyy-MM-dd");
            _arqs.datamov = _satDTO.DataMovimentacao.ToString("yyyy-MM-dd");
            _arqs.hora = _hEmi;
            _arqs.NomeArq = "XML_CANCELAMENTO";
            _arqs.caixa = _satDTO.Caixa;
            _arqs.serie = _satDTO.Serie;
            _arqs.loja = _satDTO.Loja;
            _arqs.tipo_arq = 1;
            _arqs.info_arq = "XML Cancelamento";
            _arqs.status_arq = 2;
            _arqs.ChaveNFe = _nChave;
            _arqs.rv = _satDTO.NumeroRV;
            _arqs.num_nfce = _satDTO.NumeroCFe;
            _arqs.WsCstat = 101;
            _arqs.WsxMotivo = "Cancelamento do CFe homologado";
            _arqs.check_Rx = 1;
            _arqs.VlrNFCe = _valor;

            if (!String.IsNullOrEmpty(_satDTO.XMLEfetivo))
                _arqs.XMLNFCE = clsGeral.ReadStringByteArray(_satDTO.XMLEfetivo);
            _arqs.XMLNFCE_CANC = clsGeral.ReadStringByteArray(_satDTO.XMLCancelado);
            _arqs.DataHora_rec_ws = DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss");
            _arqs.cod_mod = System.Convert.ToInt32(_doc.GetElementsByTagName("mod").Item(0).ChildNodes.Item(0).InnerText);

            _arqs.id = _arqs.RetoronaIDporChave(_nChave, _arqs.NomeTabela);

            return _arqs.Gravar(true);
        }

        /// <summary>
        /// Same parameter rule as the authorization: unset (0) means 3, and only 1 and 3 process.
        /// </summary>
        public bool GravarLogCFe(WsSATDto _satDTO)
        {
            int _nfceAplObtemNF = (Convert.ToInt32(DBHelper.LerParametro("NFCE_APLICACAO_PROCESSA_XML", true, _satDTO.Loja)));
            if (_nfceAplObtemNF == 0) _nfceAplObtemNF = 3;

            if (_nfceAplObtemNF == 1 || _nfceAplObtemNF == 3)
            {
                ProcessamentosCFe _processaCNFE = new ProcessamentosCFe();
                _processaCNFE.Processar_CFe(_satDTO.XMLCancelado, TipoXMLEnum.Cancelamento, _satDTO.NumeroRV, _satDTO.Loja, _satDTO.Caixa, _satDTO.DataMovimentacao.ToString("yyyy-MM-dd"), "00", true);
            }

            return true;
        }
    }
}
