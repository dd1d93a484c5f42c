/*
 * Receives a SAT fiscal coupon payload and dispatches it by file type to an authorization or
 * cancellation pipeline. Each pipeline runs three steps in a fixed order: save the XML file, write
 * the record to the wsLinear_arqs table, then run the CFe log processing. If any step throws, the
 * error is logged and the XML is written instead to a per-store PendenteProcessamento folder, and
 * the caller gets false rather than an exception.
 */
using GalnoNor.Metodos;
using DorveTo.Model.Interfaces;
using DorveTo.Model.Interfaces.SAT;
using DorveTo.Model.Services.SAT;
using EvneNex;
using EvneNex.Entities.Vendas;
using EvneNex.Model;
using EvneNex.Services;
using DorveTo.DTO;

namespace DorveTo.Model
{
    public class ReceberXMLSATService : IReceberXMLSATService
    {
        public bool Processar(WsSATDto _satDto)
        {
            try
            {
                // A null payload is rejected without logging and without any file being written.
                if (_satDto == null)
                    return false;

                //Processamento
                switch (_satDto.TipoArquivo)
                {
                    case TipoArquivo.NFCe:
                        return Autorizacao(_satDto);
                    case TipoArquivo.NFCeCancelamento:
                        return Cancelamento(_satDto);
                    // Any file type other than the two coupon types is ignored and reported as not
                    // processed.
                    default:
                        return false;
                }
            }
            catch (System.Exception)
            {
                throw;
            }
        }

        #region CriarPedido
        

        /// <summary>
        /// Returns true only when all three steps complete without throwing. A failure in any step
        /// stops the remaining steps and diverts the XML to the pending folder.
        /// </summary>
        public bool Autorizacao(WsSATDto _satDto)
        {

            wsLinear_arqs _arqs = new wsLinear_arqs();

            try
            {
                DorveTo.Model.Services.SAT.SATAutorizacao _satAut = new DorveTo.Model.Services.SAT.SATAutorizacao();
                // The order matters: GravarWSArqs may rewrite DataMovimentacao and Serie on the
                // DTO, and GravarLogCFe then reads the adjusted DataMovimentacao.
                _satAut.SalvarXML(_satDto);
                _satAut.GravarWSArqs(_satDto);
                _satAut.GravarLogCFe(_satDto);

                return true;
            }
            catch (System.Exception ex)
            {
                Util.CriarLog("Erro:" + ex.Message + " / " + ex.StackTrace, this.GetType().Name, System.Reflection.MethodBase.GetCurrentMethod().Name, false, true);
                SalvarPendenteProcessamento(TipoArquivo.NFCe, _satDto);
                return false;
            }
        }
        /// <summary>
        /// Runs the same three-step sequence as Autorizacao through the cancellation service. On
        /// failure the cancelled XML, not the issued one, is saved as pending.
        /// </summary>
        public bool Cancelamento(WsSATDto _satDto)
        {
            try
            {
                DorveTo.Model.Services.SAT.SATCancelamento _satCanc = new DorveTo.Model.Services.SAT.SATCancelamento();
                _satCanc.SalvarXML(_satDto);
                _satCanc.GravarWSArqs(_satDto);
                _satCanc.GravarLogCFe(_satDto);

                return true;
            }
            catch (System.Exception ex)
            {
                Util.CriarLog("Erro:" + ex.Message + " / " + ex.StackTrace, this.GetType().Name, System.Reflection.MethodBase.GetCurrentMethod().Name, false, true);
                SalvarPendenteProcessamento(TipoArquivo.NFCeCancelamento, _satDto);
                return false;
            }

        }

   

        /// <summary>
        /// The path is built as base directory + CFe\PendenteProcessamento\LJ plus the store number
        /// padded to three digits, so store 7 gives LJ007. Exceptions here are only logged, so a
        /// failed fallback save still leaves the caller returning false.
        /// </summary>
        private void SalvarPendenteProcessamento(TipoArquivo _tipoArquivo, WsSATDto _satDTO)
        {
            try
            {
                // This runs before any folder is created, so a key containing characters that are
                // invalid in file names aborts the save without touching the disk. A null key
                // passes.
                ValidarChaveNomeArquivo(_satDTO.ChaveAcesso);

                string _path = "";
                _path = clsGeralBM.RetornaDiretorioBase() + "CFe" + "\\" + "PendenteProcessamento";
                _path = string.Format(_path + @"\LJ{0}", string.Format("{0:000}", _satDTO.Loja));


                if (!System.IO.Directory.Exists(_path))
                {
                    System.IO.Directory.CreateDirectory(_path);
                }

                switch (_tipoArquivo)
                {
                    case TipoArquivo.NFCe:
                        // The file name is CFe + key + .xml. + register number padded to three
                        // digits. For example, register 2 gives a name ending .xml.002.
                        Util.SalvarXML(_satDTO.XMLEfetivo, _path + "\\" + "CFe" + _satDTO.ChaveAcesso + ".xml." + _satDTO.Caixa.ToString("000"));
                        break;
                    case TipoArquivo.NFCeCancelamento:
                        // The -Canc suffix keeps a pending cancellation from overwriting the
                        // pending authorization file with the same key.
                        Util.SalvarXML(_satDTO.XMLCancelado, _path + "\\" + "CFe" + _satDTO.ChaveAcesso + "-Canc.xml." + _satDTO.Caixa.ToString("000"));
                        break;
                    // The store folder may already have been created at this point, even though
                    // nothing is saved.
                    default:
                        //Caso TipoArquivo inválido, sai da rotina.
                        return;
                }
            }
            catch (System.Exception ex)
            {

                Util.CriarLog("Falha ao salvar na pasta de PendenteProcessamento: " + ex.Message + " / " + ex.StackTrace, this.GetType().Name, System.Reflection.MethodBase.GetCurrentMethod().Name);
            }

        }

        private static void ValidarChaveNomeArquivo(string _chave)
        {
            if (_chave != null && _chave.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0)
                throw new System.ArgumentException("Chave de acesso inválida para nome de arquivo.");
        }
        #endregion
    }
}
