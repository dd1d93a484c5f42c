/*
 * Fills a record with data from an NFC-e voiding return XML (retInutNFe) and manages XML files in
 * a store's pending-processing folder. GravarWSArqs_InutNFe takes the register number from the
 * last three characters of the file name and the date and time from dhRecbto. It rejects files
 * from a closed fiscal period and attaches the XML only when its signature and protocol checks
 * pass. The other methods build names as prefix + "NFe" + access key + suffix + three-digit
 * register, and rename, delete or save those files.
 */
using System;
using System.IO;
using System.Xml;
using CydeRo.Entities;
using System.Diagnostics;
using VelleTo;
using EvneNex.Model;

namespace DorveTo.Model.Processamentos
{
    public static partial class XMLPendenteBDMysql
    {

        /// <summary>
        /// Updates _wsArqs in place and returns false with _erros set for a bad register suffix or
        /// a closed fiscal period; any other exception is rethrown. _wsArqs.Loja must already be
        /// set, because the fiscal check reads it.
        /// </summary>
        private static bool GravarWSArqs_InutNFe(string _strXML, XmlDocument _xmlDoc, dynamic _objXML, FileInfo _arquivo, ref CydeRoArqs _wsArqs, string _cod_sit, ref string _erros)
        {
            try
            {
                int caixa = 0;

                // A failed TryParse leaves caixa at 0, so this branch is taken exactly when
                // parsing fails. For example, a name ending ".001" parses to register 1, while one
                // ending "xml" is rejected.
                if (!int.TryParse(EvneNex.Util.Right(_arquivo.Name, 3), out caixa) && caixa.Equals(0))
                {
                    _erros = "Arquivo " + _arquivo.Name + " não possui no final extensão com número do caixa formatado com 3 digitos";
                    EvneNex.Util.CriarLog("Arquivo " + _arquivo.Name + " não possui no final extensão com número do caixa formatado com 3 digitos (exemplo 001), não será processado nas tabelas do WS");
                    return false;
                }

                _wsArqs.Caixa = caixa;

                //DATA
                _wsArqs.Data = Convert.ToDateTime(_objXML.retInutNFe.infInut.dhRecbto.Substring(0, 10));

                _wsArqs.Datamov = _wsArqs.Data;

                // This runs before the time is read, so a closed period stops processing with only
                // Caixa, Data and Datamov filled.
                if (EvneNex.Util.PossuiFechamentoFiscal(_wsArqs.Loja, Convert.ToDateTime(_wsArqs.Data)))
                {
                    _erros = @"Arquivo " + _arquivo.Name + " com período de fechamento Fiscal. Para processar o arquivo reabra o período Fiscal no DorvaTro.";
                    EvneNex.Util.CriarLog(_erros);
                    return false;
                }

                //HORA
                try
                {
                    // Characters 11 to 18 hold HH:mm:ss after the 'T'. If the string is too short,
                    // Substring throws and the catch falls back to the current time.
                    _wsArqs.Hora = _objXML.retInutNFe.infInut.dhRecbto.Substring(11, 8);

                    if (string.IsNullOrEmpty(_wsArqs.Hora))
                    {
                        _wsArqs.Hora = DateTime.Now.ToString("HH:mm:ss");
                    }

                }
                catch
                {
                    _wsArqs.Hora = DateTime.Now.ToString("HH:mm:ss");
                }

                _wsArqs.Check_Rx = 1;

                // If either check fails, XMLNFCE_INUT is left untouched but the method still
                // returns true.
                if (EvneNex.Util.VerificarAssinaturaXML(_xmlDoc, CodigoModelo.NFCe) && EvneNex.Util.VerificarProtocoloXML(WSStatus.Ok, _xmlDoc, CodigoModelo.NFCe))
                {
                    _wsArqs.XMLNFCE_INUT = (clsGeral.ReadStringByteArray(_strXML));
                }

                return true;

            }
            catch (Exception)
            {
                throw;
            }

        }


        /// <summary>
        /// Returns true when the file is found, or when it already has its final name, and false
        /// when the prefixed file is missing.
        /// </summary>
        public static bool RenomearNFCePendenteProcessamentoInsert(EvneNex.Model.TipoArquivo _tipoArquivo, int _loja, int _caixa, string _chaveAcesso, string PrefixoArq = "")
        {

            try
            {
                string diretorioBase = "";
                string arqXML = "";
                string extensaoArq = "";

                diretorioBase = EvneNex.Util.RetornarDiretorioPendenteProcessamento(_loja);

                extensaoArq = EvneNex.Util.RetornarSufixoXML(_tipoArquivo);

                // For example, prefix "X", key K, suffix S and register 7 give base\XNFeKS007.
                arqXML = diretorioBase + "\\" + PrefixoArq + "NFe" + _chaveAcesso + extensaoArq + _caixa.ToString("000");

                if (File.Exists(arqXML))
                {
                    // Without a prefix the file already has the destination name.
                    if (string.IsNullOrEmpty(PrefixoArq))
                        return true;

                    // Copying with overwrite and then deleting acts as a move that replaces any
                    // existing file with the unprefixed name.
                    File.Copy(arqXML, diretorioBase + "\\NFe" + _chaveAcesso + extensaoArq + _caixa.ToString("000"),true);
                    File.Delete(arqXML);

                    return true;
                }

                return false;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Uses the same name pattern as the rename and returns false when the file is absent,
        /// without deleting anything.
        /// </summary>
        public static bool RemoverNFCePendenteProcessamentoInsert(EvneNex.Model.TipoArquivo _tipoArquivo, int _loja, int _caixa, string _chaveAcesso, string PrefixoArq = "")
        {
            try
            {
                string diretorioBase = "";
                string arqXML = "";
                string extensaoArq = "";

                diretorioBase = EvneNex.Util.RetornarDiretorioPendenteProcessamento(_loja);

                extensaoArq = EvneNex.Util.RetornarSufixoXML(_tipoArquivo);

                arqXML = diretorioBase + "\\" + PrefixoArq  + "NFe" + _chaveAcesso + extensaoArq + _caixa.ToString("000");

                if (File.Exists(arqXML))
                {
                    EvneNex.Util.RemoverArquivo(arqXML);
                    return true;
                }

                return false;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static bool SalvarNFCePendenteProcessamento(EvneNex.Model.TipoArquivo _tipoArquivo, string _xml, int _loja, int _caixa, string _chaveAcesso, string PrefixoArq = "")
        {
            try
            {
                string diretorioBase = "";

                // This builds the folder from the base directory instead of
                // RetornarDiretorioPendenteProcessamento, which the rename and remove methods use.
                diretorioBase = EvneNex.Model.clsGeralBM.RetornaDiretorioBase() + @"NFCe\PendenteProcessamento";

                // The store number is padded to three digits, so store 5 gives the folder LJ005.
                diretorioBase = string.Format(diretorioBase + @"\LJ{0}", string.Format("{0:000}", _loja));

                if (!Directory.Exists(diretorioBase))
                {
                    //Criar o diretorio se não existir
                    Directory.CreateDirectory(diretorioBase);
                }

                // Only the distribution type uses PrefixoArq. A type with no case writes nothing,
                // yet the method still returns true.
                switch (_tipoArquivo)
                {
                    //grava o arquivo de nfce encapsulado
                    case EvneNex.Model.TipoArquivo.XML_DISTRIBUICAO_NFCE:
                        {
                            EvneNex.Util.SalvarXML(_xml, diretorioBase + "\\" + PrefixoArq + "NFe" + _chaveAcesso + @"-procNFe.xml" + "." + _caixa.ToString("000"));
                            break;
                        }
                    case EvneNex.Model.TipoArquivo.XML_PROCESSAMENTO_CENTRALIZADO:
                        {
                            EvneNex.Util.SalvarXML(_xml, diretorioBase + "\\NFe" + _chaveAcesso + @"-ContOff.xml" + "." + _caixa.ToString("000"));
                            break;
                        }
                    case EvneNex.Model.TipoArquivo.XML_PROCESSAMENTO_PENDENTE:
                        {
                            EvneNex.Util.SalvarXML(_xml, diretorioBase + "\\NFe" + _chaveAcesso + @"-Pendente.xml" + "." + _caixa.ToString("000"));
                            break;
                        }
                    case EvneNex.Model.TipoArquivo.XML_CANCELAMENTO_NFCE_PENDENTE:
                        {
                            EvneNex.Util.SalvarXML(_xml, diretorioBase + "\\NFe" + _chaveAcesso + @"-CancNFe.xml" + "." + _caixa.ToString("000"));
                            break;
                        }

                }

                return true;
            }
            catch (Exception ex)
            {
                // Unlike the other methods, which rethrow, this one logs the failure and reports
                // it through its false return.
                EvneNex.Util.CriarLog("Falha ao salvar na pasta de PendenteProcessamento: " + ex.Message + " / " + ex.StackTrace, "XMLPendenteBDMysql", "SalvarNFCePendenteProcessamento");

                return false;
            }

        }


    }



}
