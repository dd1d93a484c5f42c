/*
 * Records a cancelled SAT CF-e in per-store, per-month log tables. Processar loads the XML through
 * DadosRetornoCFe and deserialises it into a CFeCanc. It then checks the period digits of chCanc,
 * runs ValidacaoCFe (which may reassign the store) and calls GravarLogCFe. GravarLogCFe marks the
 * original sale's log row as cancelled and clears that sale's tribute, PIS and RTC rows. It then
 * writes a separate row for the cancellation document. The table name travels in
 * DadosVenda.NomeTabelaLogCFe, which every later query reads.
 */
using LinearEstruturaXML.Model.SatFiscal.BaseCFe;
using TaltaBex.Interfaces.SAT;
using TaltaBex.Model.CFe;
using TaltaBex.Model.Enum;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;

namespace TaltaBex.Model.SAT
{
    public class CancelamentoCFe : IProcessamentoCancelamentoCFe
    {
        /// <summary>
        /// Set at the start of each Processar call and dropped after the log is written; as an
        /// instance field, overlapping calls on one instance share it.
        /// </summary>
        private string nomeTabelaTemporaria = "";

        /// <summary>
        /// Returns false when the XML can't be loaded or deserialised, the key period is not four
        /// digits, or validation rejects the document. Returns true once GravarLogCFe has run,
        /// without checking its result; exceptions from any step propagate to the caller.
        /// </summary>
        public bool Processar(DadosVenda _dados)
        {
            try
            {
                DadosRetornoCFe dadosRetornoCFe = new DadosRetornoCFe();
                ValidacaoCFe validacaoCFe = new ValidacaoCFe();
                CFeCanc objCFe;

                nomeTabelaTemporaria = dadosRetornoCFe.RetornarTabelaTemporaria();

                var doc = dadosRetornoCFe.RetornarXMLDocument(_dados);

                if (doc == null)
                {
                    return false;
                }

                objCFe = dadosRetornoCFe.RetornarXMLDeserializado_Cancelamento(doc);

                // Checked before anything calls Substring(5, 4) on chCanc, so a short or
                // non-numeric key ends in false rather than an exception.
                if (objCFe == null || !PeriodoChaveValido(objCFe.infCFe.chCanc))
                {
                    return false;
                }

                // Fails when the emitter CNPJ matches no numeric store code in empresa; on a
                // match, _dados.Loja is set to that code.
                if (!validacaoCFe.ValidarCFe(TipoXMLEnum.Cancelamento, _dados, objCFe))
                {
                    return false;
                }

                // For example, store 7 with 2403 at positions 5 to 8 of chCanc gives
                // log007cfe2403. It is built after ValidarCFe, which can replace _dados.Loja.
                _dados.NomeTabelaLogCFe = "log" + _dados.Loja.ToString("000") + "cfe" + objCFe.infCFe.chCanc.Substring(5, 4);
                clsGeralProcXml.CriarTabelasLog(1, _dados.Loja, _dados.NomeTabelaLogCFe);

                // dados encontrados corretamente, executa o metodo de gravar o arquivo de acordo com a tabela de NFe
                GravarLogCFe(_dados, objCFe); // Tabela Master, filha e neta


                // Reached only on the success path; the early false returns do not drop the
                // temporary table.
                if (!string.IsNullOrEmpty(nomeTabelaTemporaria))
                {
                    BaseModel.ExecutaQuery("drop table if exists " + nomeTabelaTemporaria);
                }

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Public and callable outside Processar, so the period check is repeated here. Log rows
        /// store the access key without its first three characters.
        /// </summary>
        public bool GravarLogCFe(DadosVenda _dados, CFeCanc _objCFe)
        {
            if (!PeriodoChaveValido(_objCFe.infCFe.chCanc))
            {
                throw new ArgumentException("Chave de acesso com período inválido.", "_objCFe");
            }

            _dados.NomeTabelaLogCFe = "log" + _dados.Loja.ToString("000") + "cfe" + _objCFe.infCFe.chCanc.Substring(5, 4);
            clsGeralProcXml.CriarTabelasLog(1, _dados.Loja, _dados.NomeTabelaLogCFe);

            // Finds the sale being cancelled by cutting chCanc the same way the rows store it,
            // with single quotes doubled for the SQL literal; only the first match is used.
            List<LogCFe> lstcfe = LogCFe.LocalizarPorQuery("select * from " + _dados.NomeTabelaLogCFe + " where chv_cfe ='" + _objCFe.infCFe.chCanc.Substring(3).Replace("'", "''") + "'");
            if (lstcfe.Count > 0)
            {
                // The original sale's child rows are removed by caixa, num_cfe, dt_doc and serie.
                // Caixa comes from _dados, not from the found row, and serie goes through
                // Convert.ToInt32, so "001" is written as 1. NomeTabelaLogRTC is read from _dados
                // as the caller set it.
                BaseModel.ExecutaQuery("delete from " + _dados.NomeTabelaLogCFe + "trib where caixa = '" + _dados.Caixa.ToString("000") + "' and num_cfe = " + lstcfe[0].num_cfe.ToString() + " and dt_doc = '" + string.Format("{0:yyyy-MM-dd}", Convert.ToDateTime(lstcfe[0].dt_doc)) + "' and serie = '" + Convert.ToInt32(lstcfe[0].serie).ToString() + "'");
                BaseModel.ExecutaQuery("delete from " + _dados.NomeTabelaLogCFe + "pis where caixa = '" + _dados.Caixa.ToString("000") + "' and num_cfe = " + lstcfe[0].num_cfe.ToString() + " and dt_doc = '" + string.Format("{0:yyyy-MM-dd}", Convert.ToDateTime(lstcfe[0].dt_doc)) + "' and serie = '" + Convert.ToInt32(lstcfe[0].serie).ToString() + "'");
                BaseModel.ExecutaQuery("delete from " + _dados.NomeTabelaLogRTC + " where caixa = '" + _dados.Caixa.ToString("000") + "' and num_nfce = " + lstcfe[0].num_cfe.ToString() + " and dt_doc = '" + string.Format("{0:yyyy-MM-dd}", Convert.ToDateTime(lstcfe[0].dt_doc)) + "' and serie = '" + Convert.ToInt32(lstcfe[0].serie).ToString() + "'");

                // The master row keeps its key but is marked cancelled, with the CPF/CNPJ blanked
                // and every value column zeroed.
                BaseModel.ExecutaQuery("update " + _dados.NomeTabelaLogCFe + " set cod_sit = '02', vl_cfe = 0, vl_pis = 0, vl_cofins = 0, cnpj_cpf = '', vl_desc = 0, vl_merc = 0, vl_out_da = 0, vl_icms = 0, vl_pis_st = 0, vl_cofins_st = 0, bc_icms = 0, vl_fcp = 0, vl_frete = 0 where caixa = '" + _dados.Caixa.ToString("000") + "' and num_cfe = " + lstcfe[0].num_cfe.ToString() + " and dt_doc = '" + string.Format("{0:yyyy-MM-dd}", Convert.ToDateTime(lstcfe[0].dt_doc)) + "' and serie = '" + Convert.ToInt32(lstcfe[0].serie).ToString() + "'");
            }

            // Then a row for the cancellation itself is written, keyed by its own nCFe and
            // emission date.
            LogCFe novoLogCFe = new LogCFe();
            novoLogCFe.NomeTabela = _dados.NomeTabelaLogCFe;
            novoLogCFe.caixa = _dados.Caixa.ToString("000");
            // Convert.ToInt64 throws on a non-numeric nCFe, and GravarLogCFe then exits before
            // writing the cancellation row, after the original row has already been updated.
            novoLogCFe.num_cfe = Convert.ToInt64(_objCFe.infCFe.ide.nCFe);

            // dEmi is read as yyyyMMdd: 20240315 becomes 2024-03-15 before parsing, and a shorter
            // string makes Substring throw.
            novoLogCFe.dt_doc = string.Format("{0:yyyy-MM-dd}", Convert.ToDateTime(
                _objCFe.infCFe.ide.dEmi.Substring(0, 4) + "-" +
                _objCFe.infCFe.ide.dEmi.Substring(4, 2) + "-" +
                _objCFe.infCFe.ide.dEmi.Substring(6, 2)
            ));

            // The value is already yyyy-MM-dd here, so this reformats it to the same text.
            if (!string.IsNullOrEmpty(novoLogCFe.dt_doc) && Util.IsDate(novoLogCFe.dt_doc))
            {
                novoLogCFe.dt_doc = Convert.ToDateTime(novoLogCFe.dt_doc).ToString("yyyy-MM-dd");
            }

            novoLogCFe.dt_mov = novoLogCFe.dt_doc;
            novoLogCFe.serie = _dados.Serie.ToString();
            novoLogCFe.cod_mod = _objCFe.infCFe.ide.mod;
            novoLogCFe.cod_sit = "02";
            // The stored key comes from Id, not chCanc, minus its first three characters.
            novoLogCFe.chv_cfe = _objCFe.infCFe.Id.Substring(3);
            novoLogCFe.rv = _dados.NumeroRV.ToString("000000");
            // Placed after cod_sit, chv_cfe, dt_doc, rv and caixa are set, because it receives all
            // of them.
            novoLogCFe.nfe_devol = Util.RetNFeDevol(_dados.Loja, novoLogCFe.cod_sit, novoLogCFe.chv_cfe, novoLogCFe.dt_doc, novoLogCFe.rv, novoLogCFe.caixa);
            novoLogCFe.nr_sat = _objCFe.infCFe.ide.nserieSAT;
            novoLogCFe.indpag = 1;

            // evitar dados duplicados
            BaseModel.ExecutaQuery("delete from " + _dados.NomeTabelaLogCFe + " where caixa = '" + _dados.Caixa.ToString("000") + "' and num_cfe = " + novoLogCFe.num_cfe.ToString() + " and dt_doc = '" + novoLogCFe.dt_doc + "' and serie = '" + novoLogCFe.serie + "'");

            // opcional
            Thread.Sleep(300);
            // The delete above removes any earlier row with the same caixa, number, date and
            // serie, so reprocessing a cancellation leaves one row.
            novoLogCFe.Gravar();

            // Clears child rows under the cancellation's own key, so the cancellation row has no
            // tribute, PIS or RTC detail.
            BaseModel.ExecutaQuery("delete from " + _dados.NomeTabelaLogCFe + "trib where caixa = '" + _dados.Caixa.ToString("000") + "' and num_cfe = " + novoLogCFe.num_cfe.ToString() + " and dt_doc = '" + novoLogCFe.dt_doc + "' and serie = '" + Convert.ToInt32(novoLogCFe.serie).ToString() + "'");
            BaseModel.ExecutaQuery("delete from " + _dados.NomeTabelaLogCFe + "pis where caixa = '" + _dados.Caixa.ToString("000") + "' and num_cfe = " + novoLogCFe.num_cfe.ToString() + " and dt_doc = '" + novoLogCFe.dt_doc + "' and serie = '" + Convert.ToInt32(novoLogCFe.serie).ToString() + "'");
            BaseModel.ExecutaQuery("delete from " + _dados.NomeTabelaLogRTC + " where caixa = '" + _dados.Caixa.ToString("000") + "' and num_nfce = " + novoLogCFe.num_cfe.ToString() + " and dt_doc = '" + novoLogCFe.dt_doc + "' and serie = '" + Convert.ToInt32(novoLogCFe.serie).ToString() + "'");

            return true;
        }

        /// <summary>
        /// A key with 2403 at characters 5 to 8 passes; 24A3 there, a null key or fewer than nine
        /// characters fails. The length check keeps Substring(5, 4) from throwing.
        /// </summary>
        private static bool PeriodoChaveValido(string chave)
        {
            return chave != null && chave.Length >= 9 && chave.Substring(5, 4).All(c => c >= '0' && c <= '9');
        }

        /// <summary>
        /// Throws NotSupportedException on every call; PIS rows for a cancellation are removed
        /// inside GravarLogCFe.
        /// </summary>
        public bool GravarLogCFePis(DadosVenda dados, CFeCanc objnfeProc)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Throws NotSupportedException on every call; tribute rows are removed inside
        /// GravarLogCFe.
        /// </summary>
        public bool GravarLogCFeTrib(DadosVenda dados, CFeCanc objnfeProc)
        {
            throw new NotSupportedException();
        }

        public bool GravarLogRTC(DadosVenda dados, CFeCanc objnfeProc)
        {
            // Throws NotSupportedException on every call; RTC rows are removed inside
            // GravarLogCFe.
            throw new NotSupportedException();
        }
    }
}
