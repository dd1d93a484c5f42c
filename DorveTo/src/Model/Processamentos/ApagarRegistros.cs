/*
 * Deletes rows from wslinear_processamento whose dhProcessamento is more than 60 days before the
 * current local time, then writes a log entry with the cutoff. When the table does not exist,
 * nothing is deleted or logged.
 */
using System;
using EvneNex;
using EvneNex.Model;

namespace DorveTo.Model.Processamentos
{
    public static class ApagarRegistros
    {
        public static void ApagarRegistrosProcessamentos()
        {
            try
            {
                int diasExclusao = 60;
                // The cutoff keeps the current time of day, so a row from exactly 60 days ago is
                // deleted only if it is earlier in the day.
                DateTime dataReferencia = DateTime.Now.AddDays(-diasExclusao);

                // apaga os registros da tabela wslinear_processamento que estão mais antigos do que o solicitado
                if (BaseModel.TabelaExiste("wslinear_processamento"))
                {
                    BaseModel.ExecutaQuery("delete from wslinear_processamento where dhProcessamento < '" + Util.FormataData(dataReferencia, Util.TipoData.DataHora) + "'");
                    Util.CriarLog($"Exclusão de registros da tabela wslinear_processamento anteriores à {dataReferencia} (data referência: dhProcessamento)", "ApagarRegistros", "ApagarRegistrosProcessamentos");
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
