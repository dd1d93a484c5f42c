/*
 * Manages the label print queue in filaetiquetas: marks entries printed, deletes them by id list
 * or by cutoff date, reads the queue with product descriptions, lists label printers and checks
 * the database. Writes build SQL text for the helper and return its success flag, while reads go
 * through the data access layer and block on its async results.
 */
using MideZo.Models.Geral;
using EvneNex.ConcentradorNet.Interface;
using EvneNex.DB;
using EvneNex.Interface;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using System;
using System.Text;
using System.Text.RegularExpressions;

namespace EvneNex.ConcentradorNet.Controller
{
    public class FilaEtiquetaController : IFilaEtiquetaController
    {
        private readonly IDalController _dalController;
        private readonly IDBHelperController _helperController;
        private readonly IFiltrosController _filtrosController;

        /// <summary>
        /// ServiceInjector must already hold these three services when the controller is created,
        /// and all methods share them afterwards.
        /// </summary>
        public FilaEtiquetaController()
        {
            _dalController = ServiceInjector.RecuperaServico<IDalController>();
            _helperController = ServiceInjector.RecuperaServico<IDBHelperController>();
            _filtrosController = ServiceInjector.RecuperaServico<IFiltrosController>();
        }

        private static bool IdsValidos(string ids_)
        {
            // Accepts one or more integers separated by commas, with optional spaces: "3, 7,12"
            // matches, while "3,,7" or "7;8" does not, so only digit lists reach the in(...)
            // clauses.
            return Regex.IsMatch(ids_, @"^\s*\d+\s*(,\s*\d+\s*)*$");
        }

        private static string EscapaTexto(string valor)
        {
            // Doubles backslashes and single quotes so the value stays inside a quoted SQL
            // literal; null becomes an empty string.
            return (valor ?? "").Replace("\\", "\\\\").Replace("'", "''");
        }

        public bool AtualizaImpresso(string ids_)
        {
            if (string.IsNullOrEmpty(ids_))
                return false;

            if (!IdsValidos(ids_))
                return false;

            return _helperController.ExecutaInstrucaoSQL($"update filaetiquetas set impresso = 1 where id in({ids_})").ExecutadocomExito;
        }

        public bool DeleteRegistros(string ids_)
        {
            if (string.IsNullOrEmpty(ids_))
                return false;

            StringBuilder sCriterio = new StringBuilder("delete from filaetiquetas where ");

            // Any hyphen switches to date mode: the value is read as a cutoff date and every row
            // logged on or before that day is removed; otherwise it must be a comma list of ids.
            if (ids_.Contains("-"))
            {
                sCriterio.Append($"date(datahoralog) <= '{EscapaTexto(ids_)}'");
            }
            else
            {
                if (!IdsValidos(ids_))
                    return false;

                sCriterio.Append($"id in({ids_})");
            }

            return _helperController.ExecutaInstrucaoSQL(sCriterio.ToString()).ExecutadocomExito;
        }

        public bool RecuperaStatusApi(bool verificaStatusBanco_)
        {
            bool bRetorno = true;

            //Verifica o status do banco
            if (verificaStatusBanco_)
                bRetorno = _helperController.TestarConexaoBancoDados();

            return bRetorno;
        }

        /// <summary>
        /// View vw_fila_etiquetas na controller se faz necessario em virtude do campo impressora estar em formato Json
        /// Não é possível converter para descrição usando estrutura atual;
        /// </summary>
        public List<MFilaEtiquetas> RecuperaFila(string criterioQuery)
        {
            List<MFilaEtiquetas> lista = new List<MFilaEtiquetas>();

            try
            {
                //Produtos impressos por produto
                StringBuilder criterio = new StringBuilder("select a.id,a.es1_cod,a.filial,a.texto,a.datahoralog,a.impressora,b.es1_desc ");
                criterio.Append("from filaetiquetas a ");
                // The inner join keeps only rows whose es1_cod exists in es1p; rows with es1_cod
                // -1, which hold several products in one field, come from the second query with a
                // fixed description.
                criterio.Append("inner join es1p b on a.es1_cod = b.es1_cod ");
                criterio.Append("where 1 = 1 ");

                if (!string.IsNullOrEmpty(criterioQuery))
                    criterio.Append($" {criterioQuery} ");

                criterio.Append("order by a.datahoralog,a.es1_cod");

                // The filter object is shared by both queries, so it is cleared before each one to
                // avoid carrying over the previous query.
                _filtrosController.Clear();
                _filtrosController.SelectQuery(criterio.ToString());

                lista.AddRange(_dalController.RecuperaListaAsync<MFilaEtiquetas>(_filtrosController).Result);

                //Lista de produtos separada por "," no mesmo campo
                criterio = new StringBuilder("select a.id,a.es1_cod,a.filial,a.texto,a.datahoralog,a.impressora,'LISTA DE PRODUTO(S)' as es1_desc  ");
                criterio.Append("from filaetiquetas a ");
                criterio.Append("where es1_cod = -1 ");

                if (!string.IsNullOrEmpty(criterioQuery))
                    criterio.Append($" {criterioQuery} ");

                criterio.Append("order by a.datahoralog,a.es1_cod");

                _filtrosController.Clear();
                _filtrosController.SelectQuery(criterio.ToString());

                lista.AddRange(_dalController.RecuperaListaAsync<MFilaEtiquetas>(_filtrosController).Result);
            }
            catch (Exception ex)
            {
                // On error the failure is logged and whatever rows were already read are returned.
                _helperController.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
            }

            // Both result sets are merged and ordered newest first.
            return (lista.OrderByDescending(o => o.DataHoraLog)).ToList();
        }

        public List<MEtiquetas> RecuperaListaEtiquetas()
        {
            return _dalController.RecuperaListaAsync<MEtiquetas>("impressora_de_etiqueta", "id > 0").Result;
        }
    }
}
