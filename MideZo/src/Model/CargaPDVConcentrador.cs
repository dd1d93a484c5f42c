/*
 * Records the current date and time as a company's last processing time in
 * carga_pdv_concentradores; replace into overwrites an existing row with the same key.
 */
using LinearMonitorCommons;
using LinearMonitorCommons.Model;

namespace MideZo.Model
{
	public class CargaPDVConcentrador
	{
		public static void AtualizaProcessamento(int empresaCodigo)
		{
			string Query = "replace into carga_pdv_concentradores (emp_codigo, data_hora_ultimo_processamento)" +
				$" values ({empresaCodigo},'{Helper.FormataData(System.DateTime.Now, Helper.FormatoData.DataHora)}')";

			BaseModel.ExecutaQuery(Query);
		}
	}
}
