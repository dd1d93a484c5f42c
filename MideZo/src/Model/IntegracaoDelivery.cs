/*
 * Tells whether the delivery app with the given code has an active row in integracao_delivery; any
 * database error is logged and treated as disabled.
 */
namespace MideZo.Model
{
	public class IntegracaoDelivery
	{
		public static bool Habilitado(byte CodigoApp)
		{
			try
			{
				using (System.Data.IDbConnection conexaoTemp = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
				using (System.Data.IDataReader reader = EvneNex.DB.DBHelper.RecuperaReader("select 1 from integracao_delivery where codigo_aplicativo = " + CodigoApp + " and ativo = 1", conexaoTemp))
				{
					if (reader.Read())
					{
						return true;
					}

					return false;
				}
			}
			catch (System.Exception ex)
			{
				EvneNex.DB.DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
				return false;
			}
		}
	}
}
