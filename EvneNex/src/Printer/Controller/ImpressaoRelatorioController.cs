/*
 * Reads and updates a report print queue and a list of report printers through SQL text. Each read
 * builds a select, adds the caller's criterion after "where" when one is given, stores the query
 * in the filter controller and then has the data access controller run it, waiting on the result.
 * Each write takes a delimited string and runs the resulting statements through the DB helper.
 * Errors are logged through the helper, after which reads return null and writes return false. The
 * three collaborators are resolved once in the constructor and shared by every method.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Data;
using System.Text;
using EvneNex.Interface;
using EvneNex.PrinterNet.Interface;
using MideZo.Models.Geral;
using EvneNex.DB;

namespace EvneNex.Printer.Controller
{
    public class ImpressaoRelatorioController: IImpressaoRelatorioController
    {
        private readonly IDalController _dalController;
        private readonly IFiltrosController _filtroController;
        private readonly IDBHelperController _helperController;

        public ImpressaoRelatorioController()
        {
            _dalController = ServiceInjector.RecuperaServico<IDalController>();
            _filtroController = ServiceInjector.RecuperaServico<IFiltrosController>();
            _helperController = ServiceInjector.RecuperaServico<IDBHelperController>();
        }
        /// <summary>
        /// The criterion is appended as is, so it must be a valid SQL condition using the aliases a
        /// and b, such as "a.impressora = 'X'". The left join keeps queue rows whose userlog
        /// matches no user; those rows have no user name.
        /// </summary>
        public List<MImpressaoRelatorio> RecuperaFila(string criterioQuery)
        {
            List<MImpressaoRelatorio> impressao = null;
            try
            {
                StringBuilder instrucaoSQL = new StringBuilder("select a.id,a.arquivo,a.datahoralog,a.nomearquivo,a.impressora,b.us_nome from filarelatorios a ");
                instrucaoSQL.Append("left join usuario b on a.userlog = b.us_cod ");
                if (!string.IsNullOrWhiteSpace(criterioQuery))
                {
                    instrucaoSQL.Append("where "+ criterioQuery);
                }
                // The filter controller carries the query into the list call below, so it must be
                // set first.
                _filtroController.SelectQuery(instrucaoSQL.ToString());
                // Result blocks until the query finishes; a failure arrives as an
                // AggregateException and is logged by the catch.
                impressao = _dalController.RecuperaListaAsync<MImpressaoRelatorio>(_filtroController).Result;
            }
            catch (Exception ex)
            {
                _helperController.TrataErroLog(ex, MethodBase.GetCurrentMethod());
            }
            return impressao;
        }
        /// <summary>
        /// Splits on '|' and runs each non-blank piece as its own statement on one connection, so
        /// "A|B|" runs A, then B. Blank input returns true without opening a connection; a failing
        /// statement stops the rest and returns false.
        /// </summary>
        public bool AtualizaStatusMinhasImpressoras(string registros)
        {
            if (string.IsNullOrWhiteSpace(registros))
            {
                return true;
            }
            try
            {
                string[] instrucoes = registros.Split(new char[] { '|' });
                using (IDbConnection db = _helperController.ConexaoBD(BancoConexao.velrivel))
                {
                    foreach (string insert in instrucoes.Where(p => !string.IsNullOrWhiteSpace(p)))
                    {
                        _helperController.ExecutaInstrucaoSQL(insert, db);
                    }
                }
            }
            catch (Exception ex)
            {
                _helperController.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                return false;

            }
            return true;
        }

        /// <summary>
        /// Follows the same pattern as RecuperaFila without a join, returning null on error.
        /// </summary>
        public List<MImpressoraRelatorios> RecuperaListaImpressorasRelatorios(string criterioQuery)
        {
            List<MImpressoraRelatorios> mImpressoraRelatorios = null;

            try
            {
                StringBuilder instrucaoSQL = new StringBuilder("select id,hostnamemaquina,nomeimpressora,ultimostatus from impressora_de_relatorio ");

                if (!string.IsNullOrWhiteSpace(criterioQuery))
                {
                    instrucaoSQL.Append("where " + criterioQuery);
                }
                _filtroController.SelectQuery(instrucaoSQL.ToString());
                mImpressoraRelatorios = _dalController.RecuperaListaAsync<MImpressoraRelatorios>(_filtroController).Result;
            }
            catch (Exception ex)
            {
                _helperController.TrataErroLog(ex, MethodBase.GetCurrentMethod());
            }

            return mImpressoraRelatorios;
        }
        /// <summary>
        /// ids is placed inside IN(...), so "3,7" deletes rows 3 and 7; blank input returns true
        /// without running anything.
        /// </summary>
        public bool DeletaRegistros(string ids)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(ids))
                {
                    return true;
                }
                return _helperController.ExecutaInstrucaoSQL($"delete from filarelatorios where id in({ids})").ExecutadocomExito;
            }
            catch (Exception ex)
            {
                _helperController.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                return false;
            }
        }
        public bool AtualizaStatusImpressao(string ids, string status)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(ids))
                {
                    return true;
                }
                // A non-numeric status throws FormatException, which is logged and gives false; a
                // null status converts to 0.
                return _helperController.ExecutaInstrucaoSQL($"update filarelatorios set statusimpressao = {Convert.ToInt32(status)} where id in({ids})").ExecutadocomExito;
            }
            catch (Exception ex)
            {
                _helperController.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                return false;
            }
        }
    }
}
