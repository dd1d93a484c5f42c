/*
 * Imports data-collector rows as one tracked job. It reserves a product code, marks the job as
 * started, hands each row to the model, runs the model's post-processing and marks the job
 * concluded with the item count. The model increments that count through a ref parameter. On any
 * exception it logs the error and marks the job cancelled, storing the error text and the count
 * reached so far, and returns false.
 */
using System;
using DorveTo.Interfaces.Processamentos.ProcessamentoRegistros;
using DorveTo.Model.Processamentos.ProcessamentoRegistros;
using EvneNex.DTO.Processamentos.ProcessamentoRegistros;
using EvneNex.Model;

namespace DorveTo.Services.Processamentos.ProcessarRegistros
{
    public class ImportacaoColetorService : IImportacaoColetorService
    {
        public bool ProcessarImportacaoColetor(ImportacaoColetorDto dadosDto)
        {

            long qtdItens = 0;

            try
            {
                // A zero result is retried once and then replaced with 1. The same codprod value
                // is passed to every row below.
                long codprod = EvneNex.Util.ProxCod("coletor_produto","Codigo");
                if (codprod == 0)
                {
                    codprod = EvneNex.Util.ProxCod("coletor_produto", "Codigo");
                }

                if (codprod == 0)
                    codprod++;

                ImportacaoColetor model = new ImportacaoColetor();
                // qtdItens is still 0 here, so the job starts with a count of zero.
                BaseModel.ExecutaQuery("update wslinear_processamento_dados set processamento_executado = " + ((int)ProcessamentoStatus.ProcessamentoIniciado).ToString() + ", processamento_qtdregistros = " + qtdItens.ToString() + " where processamento_id = " + ((int)TipoProcessamento.ImportacaoTabelaColetor).ToString(), true, true);

                foreach (DadosImportacaoColetorDto dado in dadosDto.dadosImportacaoColetor)
                {

                    // InserirDadosVenda increases qtdItens through the ref parameter. If a later
                    // row throws, the count reached so far goes into the cancelled status.
                    model.InserirDadosVenda(dado, codprod, ref qtdItens);

                }

                model.ProcessarItensTabelaColetor();

                model.Dispose();

                // Reached only after every row and the post-processing have finished, so
                // "concluded" carries the full count.
                BaseModel.ExecutaQuery("update wslinear_processamento_dados set processamento_executado = " + ((int)ProcessamentoStatus.ProcessamentoConcluido).ToString() + ", processamento_qtdregistros = " + qtdItens.ToString() + " where processamento_id = " + ((int)TipoProcessamento.ImportacaoTabelaColetor).ToString(), true, true);

                if (model != null)
                    model = null;

                return true;
            }
            catch (Exception ex)
            {
                string _descricaoErro = "Erro: " + ex.Message + " / " + ex.StackTrace;
                EvneNex.Util.CriarLog(_descricaoErro, "ImportacaoColetorService", "ProcessarImportacaoColetor");
                // Backslashes and single quotes are doubled so that the error text fits inside the
                // single-quoted SQL literal.
                EvneNex.Model.BaseModel.ExecutaQuery("update wslinear_processamento_dados set processamento_descricao = '" + _descricaoErro.Replace("\\", "\\\\").Replace("'", "''") + "', processamento_executado = " + ((int)ProcessamentoStatus.ProcessamentoCancelado).ToString() + ", processamento_qtdregistros = " + qtdItens.ToString() + " where processamento_id = " + ((int)TipoProcessamento.ImportacaoTabelaColetor).ToString(), true, true);
                return false;
            }
        }
    }
}
