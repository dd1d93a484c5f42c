/*
 * Finds type-3 entries in a filial's monthly financial log that have no matching record in the
 * monthly CFe log for the same date, receipt number and caixa. It totals their values and attaches
 * any collection control code. It does this through a temporary table and then checks the CFe
 * numbers of the neighbouring receipts. Matches are added to the caller's list as
 * RVSemRelacionamento items.
 */
using System;
using System.Data;
using System.Collections.Generic;
using System.Windows.Forms;

using EvneNex.DB;
using EvneNex.DTO.Processamentos.ProcessamentoRegistros;
using EvneNex.Model;

namespace CydeRo.Model.Processamentos.ProcessamentoRegistros.ImportacaoColetor
{
    public static class RVSemRelacionamento
    {
        /// <summary>
        /// Returns false only when creating the temporary table returns null. Otherwise it returns
        /// true, even when nothing was added to the list.
        /// </summary>
        public static bool Executar(WSFiltros filtros, ref List<DadosImportacaoColetorSelecionadoDto> _listaItensSelecionadoDto)
        {
            // Each run builds its grouped data in this temporary table. The create statement only
            // creates it if it does not already exist.
            string nomeTabelaTemp = DBHelper.RetornaNomeTabelaTemporaria();
            string csql = "drop table if exists " + nomeTabelaTemp;
            string csqlFiltroWS = "";
            long numCFeVenda = 0;
            long numCFeCancel = 0;

            //criar a tabela do cydero
            csql = "create table if not exists " + nomeTabelaTemp + "(" +
                   "select lf.data,lf.caixa, lf.cupom, sum(lf.valor) as total, wp.codControle from " + filtros.nomeTabelaLogFin + " " +
                              "lf left join " + filtros.nomeTabelaLogCFe + " lc on lf.data = lc.dt_doc and lf.cupom = lc.rv and lf.caixa = lc.caixa " +
                              "left join wslinear_processamento wp on wp.loja = " + filtros.loja + " and wp.data = lf.data and wp.rv = lf.cupom and wp.caixa = lf.caixa " +
                              "where lc.rv is null and lf.tipo = 3" + filtros.csqlFiltroLogFin +
                              " GROUP BY lf.data,lf.caixa,lf.cupom)";

            // The create query runs through ExecutaQueryDT. A null result is logged with the SQL
            // text, and the method exits without touching the list.
            System.Data.DataTable dtbFuncTable = BaseModel.ExecutaQueryDT(csql);
            if (dtbFuncTable == null)
            {
                EvneNex.Util.CriarLog("Não foram encontrados registros. " +
                                  "csql = " + csql, "RVSemRelacionamento", "Executar", false, false, false, false);
                return false;
            }

            //selecionar os itens da tabela cydero
            csql = "select * from " + nomeTabelaTemp;
            System.Data.DataTable _dtbTabelaTemporaria = BaseModel.ExecutaQueryDT(csql);

            if (_dtbTabelaTemporaria != null && _dtbTabelaTemporaria.Rows.Count > 0)
            {
                //fazer comparativo com o log de cfe
                foreach (DataRow drTemp in _dtbTabelaTemporaria.Rows)
                {
                    csqlFiltroWS = filtros.csqlFiltroLogCFe + " and caixa = '" + Convert.ToInt32(drTemp["caixa"]).ToString("000") + "'";

                    //pegar o número do cfe da venda anterior (número da venda menos um)
                    numCFeVenda = Convert.ToInt64(DBHelper.LerNome(filtros.nomeTabelaLogCFe, "caixa = '" + Convert.ToInt32(drTemp["caixa"]).ToString("000") + "' and rv = '" + (Convert.ToInt64(drTemp["cupom"]) - 1).ToString("000000") + "'", "num_cfe", "N", "", ""));

                    //pegar o número do cfe da venda seguinte (número da venda mais um)
                    numCFeCancel = Convert.ToInt64(DBHelper.LerNome(filtros.nomeTabelaLogCFe, "caixa = '" + Convert.ToInt32(drTemp["caixa"]).ToString("000") + "' and rv = '" + (Convert.ToInt64(drTemp["cupom"]) + 1).ToString("000000") + "'", "num_cfe", "N", "", ""));

                    //comparar os cfes
                    if (numCFeVenda > 0 && numCFeCancel > 0 && (numCFeVenda + 1) == numCFeCancel)
                    {
                        DadosImportacaoColetorSelecionadoDto _dadosImportacaoColetorSelecionadoDto = new DadosImportacaoColetorSelecionadoDto();
                        DadosImportacaoColetorDto _dadosImportacaoColetorDto = new DadosImportacaoColetorDto();

                        _dadosImportacaoColetorSelecionadoDto.tipoProcImpColetor = TipoProcImpColetorEnum.RVSemRelacionamento;
                        // The filial comes from the filter string, which CarregarFiltros already
                        // stripped of leading zeros.
                        _dadosImportacaoColetorDto.Loja = Convert.ToInt32(filtros.loja);
                        _dadosImportacaoColetorDto.Caixa = Convert.ToInt32(drTemp["caixa"]);
                        _dadosImportacaoColetorDto.Data = Convert.ToDateTime(drTemp["data"]);
                        _dadosImportacaoColetorDto.RV = Convert.ToInt64(drTemp["cupom"]);
                        _dadosImportacaoColetorDto.ValorTotal = EvneNex.Util.Moeda(Convert.ToDecimal(drTemp["total"]), 2);

                        //inserir o codigo de coletor caso exista
                        if (!drTemp.IsNull("codControle"))
                        {
                            _dadosImportacaoColetorDto.codColetor = Convert.ToInt64(drTemp["codControle"]);
                        }

                        _dadosImportacaoColetorSelecionadoDto.dadosImportacaoColetor = _dadosImportacaoColetorDto;
                        _listaItensSelecionadoDto.Add(_dadosImportacaoColetorSelecionadoDto);
                    }
                }
            }

            // Both tables are disposed after the loop, whether or not any rows matched.
            if (_dtbTabelaTemporaria != null)
                _dtbTabelaTemporaria.Dispose();
            if (dtbFuncTable != null)
                dtbFuncTable.Dispose();

            return true;
        }
    }
}
