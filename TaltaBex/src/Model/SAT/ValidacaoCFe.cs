/*
 * Checks a deserialised CF-e before it is logged. ValidarCFe picks a sequence of checks by
 * document type. The private checks return true when they find a problem, and the sequence turns
 * that into false. The CNPJ checks can change DadosVenda.Loja to the store whose empresa row holds
 * the emitter CNPJ. The authorisation path then renames and creates the log table for that store
 * before reading from it.
 */
using System;
using System.Windows.Forms;
using EvneNex;
using EvneNex.DB;
using Raiz = LinearEstruturaXML.Model.SatFiscal.BaseCFe;

namespace TaltaBex.Model.SAT
{
    public class ValidacaoCFe
    {
        /// <summary>
        /// Casts _objCFe to CFeProc for Autorizacao (and ProcCFe, which shares its value) and to
        /// CFeCanc for Cancelamento; a mismatched object throws InvalidCastException to the caller.
        /// Inutilizacao and any other value pass with true.
        /// </summary>
        public bool ValidarCFe(Enum.TipoXMLEnum _tipoXML, DadosVenda _dados, object _objCFe)
        {
            try
            {
                switch (_tipoXML)
                {
                    case Enum.TipoXMLEnum.Autorizacao:
                        return ValidarCFe_Autorizacao(_dados, (Raiz.CFeProc)_objCFe);
                    case Enum.TipoXMLEnum.Cancelamento:
                        return ValidarCFe_Cancelamento(_dados, (Raiz.CFeCanc)_objCFe);
                    default:
                        return true;
                }
            }
            catch (Exception)
            {

                throw;
            }
        }

        /// <summary>
        /// Order matters: the CNPJ check may set Loja, the table is then named from Loja, and only
        /// then is that table queried for an earlier cancellation.
        /// </summary>
        private bool ValidarCFe_Autorizacao(DadosVenda _dados, Raiz.CFeProc _objCFe)
        {
            if (ValidarCNPJ_Autorizacao(_dados, _objCFe))
            {
                return false;
            }

            // The log table is named again for the store the check may have set.
            _dados.NomeTabelaLogCFe = "log" + _dados.Loja.ToString("000") + "cfe" + _objCFe.CFe.infCFe.Id.Substring(5, 4);
            clsGeralProcXml.CriarTabelasLog(1, _dados.Loja, _dados.NomeTabelaLogCFe);

            if (ValidarDataChaveAcesso_Autorizacao(_dados, _objCFe))
            {
                return false;
            }

            if (ValidarRegistroCancelado(_dados, _objCFe))
            {
                return false;
            }

            return true;
        }

        private bool ValidarCFe_Cancelamento(DadosVenda _dados, Raiz.CFeCanc _objCFe)
        {
            if (ValidarCNPJ_Cancelamento(_dados, _objCFe))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// True when the log row for this key already has cod_sit '02', so an authorisation for a
        /// sale already logged as cancelled is rejected. Id.Substring(3, 44) needs at least 47
        /// characters or it throws.
        /// </summary>
        private bool ValidarRegistroCancelado(DadosVenda dados, Raiz.CFeProc _objCFe)
        {
            try
            {
                if (DBHelper.LerNome(dados.NomeTabelaLogCFe, "chv_cfe = '" + _objCFe.CFe.infCFe.Id.Substring(3, 44).Replace("'", "''") + "' limit 1", "cod_sit", "C", "", "", null).Equals("02"))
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

        /// <summary>
        /// Compares characters 5 to 8 of Id with dEmi as yyMM: dEmi 20240315 gives 2403, which must
        /// match. Any exception, such as from a short string or a bad date, is swallowed and the
        /// check passes.
        /// </summary>
        private bool ValidarDataChaveAcesso_Autorizacao(DadosVenda dados, Raiz.CFeProc _objCFe)
        {
            try
            {
                if (_objCFe.CFe.infCFe.Id.Substring(5, 4) != string.Format("{0:yyMM}", Convert.ToDateTime(_objCFe.CFe.infCFe.ide.dEmi.Substring(0, 4) + "-" + _objCFe.CFe.infCFe.ide.dEmi.Substring(4,2) + "-" + _objCFe.CFe.infCFe.ide.dEmi.Substring(6, 2))))
                {
                    return true;
                }
            }
            catch (Exception)
            {

            }
            return false;
        }

        /// <summary>
        /// Returns false, skipping the check, on a machine whose name contains desenv in any case
        /// or when the emitter CNPJ is empty. Otherwise a numeric emp_codigo sets dados.Loja, and
        /// no match or a non-numeric code rejects the document. Exceptions are swallowed and count
        /// as a pass.
        /// </summary>
        private bool ValidarCNPJ_Autorizacao(DadosVenda dados, Raiz.CFeProc objnfeProc)
        {
            try
            {
                bool isDesenv = SystemInformation.ComputerName.ToLower().IndexOf("desenv") >= 0;
                string cnpjdestinatario = objnfeProc.CFe.infCFe.emit.CNPJ;
                if (!isDesenv && !String.IsNullOrEmpty(cnpjdestinatario))
                {
                    // validar se é de outra loja
                    string lojaCNPJ = DBHelper.LerNome("empresa", "emp_cgc = '" + cnpjdestinatario.Replace("'", "''") + "'", "emp_codigo", "C", "", "", null);


                    if (!String.IsNullOrEmpty(lojaCNPJ) && Util.IsNumeric(lojaCNPJ))
                    {
                        dados.Loja = Convert.ToInt32(lojaCNPJ);

                    }
                    else
                    { return true; }
                }
            }
            catch (Exception)
            {
            }
            return false;
        }

        private bool ValidarDataChaveAcesso_Cancelamento(DadosVenda dados, Raiz.CFeCanc _objCFe)
        {
            try
            {
                if (_objCFe.infCFe.Id.Substring(5, 4) != string.Format("{0:yyMM}", Convert.ToDateTime(_objCFe.infCFe.ide.dEmi.Substring(0, 4) + "-" + _objCFe.infCFe.ide.dEmi.Substring(4, 2) + "-" + _objCFe.infCFe.ide.dEmi.Substring(6, 2))))
                {
                    return true;
                }
            }
            catch (Exception)
            {

            }
            return false;
        }

        /// <summary>
        /// Same lookup as ValidarCNPJ_Autorizacao, with the CNPJ read from the cancellation's own
        /// infCFe.
        /// </summary>
        private bool ValidarCNPJ_Cancelamento(DadosVenda dados, Raiz.CFeCanc objnfeProc)
        {
            try
            {
                bool isDesenv = SystemInformation.ComputerName.ToLower().IndexOf("desenv") >= 0;
                string cnpjdestinatario = objnfeProc.infCFe.emit.CNPJ;
                if (!isDesenv && !String.IsNullOrEmpty(cnpjdestinatario))
                {
                    // validar se é de outra loja
                    string lojaCNPJ = DBHelper.LerNome("empresa", "emp_cgc = '" + cnpjdestinatario.Replace("'", "''") + "'", "emp_codigo", "C", "", "", null);


                    if (!String.IsNullOrEmpty(lojaCNPJ) && Util.IsNumeric(lojaCNPJ))
                    {
                        dados.Loja = Convert.ToInt32(lojaCNPJ);

                    }
                    else
                    { return true; }
                }
            }
            catch (Exception)
            {
            }
            return false;
        }
    }
}
