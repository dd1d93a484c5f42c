/*
 * Trims movpreco to its most recent dates, then stamps today's date in versao_data when that table
 * exists.
 */
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;

namespace MideZo.Model
{
    public class MovPreco : BaseModel
    {
        public static void ApagarRegistros(int quantidadeDatas)
        {
            try
            {
                DateTime dataCorte = Util.RecuperaDataCorte("select data from movpreco group by data order by data desc", quantidadeDatas);

                // Year 1 is the DateTime default and means no cutoff was found, so nothing is
                // deleted. Rows dated exactly on the cutoff are kept because the comparison is
                // strict.
                if (dataCorte.Year != 1)
                {
                    string sqlExecute = "delete from movpreco where data < '" + Helper.FormataData(dataCorte) + "'";
                    ExecutaQuery(sqlExecute);
                }

                // Runs even when nothing was deleted, and sets the movpreco column on every row of
                // versao_data.
                if (TabelaExiste("versao_data"))
                {
                    string sqlExecute = "update versao_data set movpreco = '" + Helper.FormataData(DateTime.Now.Date) + "'";
                    ExecutaQuery(sqlExecute);
                }
            }
            catch
            {
                throw;
            }
        }
    }
}
