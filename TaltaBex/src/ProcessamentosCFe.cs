using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Threading;
using TaltaBex.Model.Enum;
using TaltaBex.Model;
using EvneNex;
using EvneNex.Model;
using TaltaBex.Model.SAT;

namespace TaltaBex
{
    /// <summary> Classe que realiza o processamento dos arquivos
    /// XML para atualizar as tabelas do ECF com informações de
    /// retorno de NFC-e e arquivos enviados para SEFAZ-SP </summary>
    public class ProcessamentosCFe
    {
        // <summary> Path do Filename
        // </summary>
        public string _PathFilename { get; set; }

        /// <summary>
        /// Nome do banco utilizado para fazer a conexão com o MySQL
        /// </summary>
        private string cNomeBanco = "";

        /// <summary>
        /// O método random será utilizado para gerar
        /// números aleatórios para o nome das tabelas temporárias
        /// </summary>
        private Random random;

        /// <summary> Construtor da classe que eu estou usando
        /// </summary>
        public ProcessamentosCFe()
        {
            // "velrivel" is used when the setting is absent.
            cNomeBanco = clsGeralProcXml.ParametroINI("Settings", "nomebanco", "velrivel");
            random = new Random();
        }

        /// <summary> Construtor da classe que eu estou usando a partir 
        /// de um arquivo específico
        /// </summary>
        public ProcessamentosCFe(string _pathFileName)
        {
            _PathFilename = _pathFileName;
            random = new Random();
        }

        /// <summary>
        /// Método que processa um XML para 
        /// finalizar a inserção da NFC-e em CFe ou mesmo
        /// para guardar algumas informações específicas do SEFAZ
        /// para imprimir no cupom posteriormente
        /// </summary>
        /// <param name="_rv">Número do RV</param>
        /// <param name="_xml">XML</param>
        /// <param name="_tipoXML">Tipo de XML</param>
        /// <param name="_filial">Filial da CFe</param>
        /// <param name="_caixa">Caixa da CFe</param>
        /// <param name="_data">Data da Venda da CFe</param>
        /// <param name="_codSit">Código de Situação retornado do SEFAZ para autorizar a NFC-e</param> 
        /// <param name="_assincrono">Indica se a função será assíncrona (utilização de thread)</param>       
        public bool Processar_CFe(string _xml, TipoXMLEnum _tipoXML, long _rv, int _filial, int _caixa, string _data = "", string _codSit = "00", bool _assincrono = true)
        {
            List<string> Parametros;
            Thread t;
            try
            {
                Parametros = new List<string>();
                Parametros.Add(_rv.ToString());
                Parametros.Add(_xml);
                Parametros.Add(_filial.ToString());
                Parametros.Add(_caixa.ToString());
                Parametros.Add(_data);
                Parametros.Add(Convert.ToInt32(_tipoXML).ToString());
                Parametros.Add(_codSit);

                if (_assincrono)
                {
                    // The thread is a foreground thread by default, so the process stays alive
                    // until the XML is processed. Parametros is captured by the lambda.
                    t = new Thread(() => ProcessarXMLLogs(Parametros));
                    t.Start();
                }
                else
                {
                    ProcessarXMLLogs(Parametros);
                }

                // True only means the work was started or run. Failures inside ProcessarXMLLogs
                // are logged there and never reach the caller.
                return true;
            }
            catch (Exception er)
            {
                clsGeralProcXml.CriarLog("Erro: " + er.Message + "\n\r" + er.StackTrace, "ProcessamentosCFe", "Processar_CFe");
                return false;
            }
        }

        /// <summary>
        /// Processa o XML a partir da lista de parâmetros da venda
        /// </summary>
        /// <param name="_parametros"></param>
        private void ProcessarXMLLogs(List<string> _parametros)
        {
            Int32 _tiposXML;
            DadosVenda cDadosVenda;
            List<string> Parametros = _parametros;
            // Parameters are read by position. Index 5 holds the enum as an integer string, and
            // the order must match the list built in Processar_CFe.
            _tiposXML = Convert.ToInt32(Parametros[5]);

            cDadosVenda = new DadosVenda();
            try
            {
                cDadosVenda.TipoXML = (TipoXMLEnum)_tiposXML;

                cDadosVenda.Loja = Convert.ToInt32(Parametros[2]);
                cDadosVenda.Caixa = Convert.ToInt32(Parametros[3]);

                // A zero Serie falls back to the register number.
                if (cDadosVenda.Serie == 0)
                {
                    cDadosVenda.Serie = cDadosVenda.Caixa;
                }

                // With the default empty _data the current date is used.
                cDadosVenda.DataVenda = string.IsNullOrWhiteSpace(Parametros[4]) ? DateTime.Now : Convert.ToDateTime(Parametros[4]);

                cDadosVenda.NumeroRV = Convert.ToInt64(Parametros[0]);
                cDadosVenda.Xml = Parametros[1];

                // Verifica se possui fechamento fiscal e impede de receber webhook
                if (Util.PossuiFechamentoFiscal(cDadosVenda.Loja, cDadosVenda.DataVenda))
                {
                    return;
                }

                // When this check fails the sale is dropped without processing or a log.
                if (!Util.RegionalWindowsOptions())
                {
                    return;
                }
                
                // Any other TipoXML value is ignored.
                switch (cDadosVenda.TipoXML)
                {
                    case TipoXMLEnum.Autorizacao:
                        {
                            AutorizacaoCFe oAutorizacaoCFe;
                            oAutorizacaoCFe = new AutorizacaoCFe();
                            oAutorizacaoCFe.Processar(cDadosVenda);
                            break;
                        }
                    case TipoXMLEnum.Cancelamento:
                        {
                            CancelamentoCFe oCancelamentoCFe;
                            oCancelamentoCFe = new CancelamentoCFe();
                            oCancelamentoCFe.Processar(cDadosVenda);
                            break;
                        }
                }
            }
            catch (Exception er)
            {
                // cDadosVenda is created before the try so it can be logged here. NumeroRV is
                // still its initial value if the failure happened before it was set.
                clsGeralProcXml.CriarLog("ProcessarXML RV " + cDadosVenda.NumeroRV.ToString() + " Erro: " + er.Message + "\n\r" + er.StackTrace, "Processar_CFe", "ProcessarXMLLogs");
            }
        }

        /// <summary>
        /// Gera o nome da tabela temporária
        /// </summary>
        /// <returns></returns>
        public string TabelaTemporaria(string sTab = "")
        {
            string sNomeTabela = "";

            try
            {
                // A null sTab throws here and ends in the fallback below.
                if (sTab.Trim() == "")
                {
                    sTab = "tabtemp";
                }
                                
                do
                {
                    // The value is 1 to 499999999, padded to nine digits, so 7 gives
                    // "tabtemp000000007". The loop draws again while a table with that name
                    // exists.
                    sNomeTabela = sTab + random.Next(1, 500000000).ToString("000000000");
                }
                while (BaseModel.TabelaExiste(sNomeTabela));

                return sNomeTabela;
            }
            catch (Exception)
            {
                // On any error the name is the fixed "tabtemp", without a suffix.
                return "tabtemp";
            }
        }
    }
}
