/*
 * Looks up suppliers in table cg2, either by CNPJ or as the supplier whose CNPJ matches a company
 * flagged as distribution center. The CNPJ lookups return 0 when no row matches, and they log and
 * rethrow errors. VinculadoCentralDistribuicao fills this instance through CarregarObjeto, which
 * reads one row and also loads the payment condition by its code.
 */
namespace MideZo.Model
{
	public class Fornecedor
	{
		public long Codigo { get; set; }
		public string Nome { get; set; }
		public CondicaoPagamento CondicaoPagamento { get; set; }

		/// <summary>
		/// The payment condition is created up front because CarregarObjeto calls into it when a
		/// row is found.
		/// </summary>
		public Fornecedor()
		{
			CondicaoPagamento = new CondicaoPagamento();
		}

		#region Métodos Privados

		public static decimal RecuperaValorAcrescimoNaCotacao(string cnpj)
		{
			try
			{
				// The CNPJ is passed through TrataCaracteresEspeciaisBD before it is placed inside
				// the quoted literal.
				string query = "select cg2_acrescimocotacao from cg2 where cg2_cgc = '" + LinearMonitorCommons.DB.DBHelper.TrataCaracteresEspeciaisBD(cnpj) + "'";
				using (System.Data.IDbConnection conexaoTemp = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
				using (System.Data.IDataReader reader = EvneNex.DB.DBHelper.RecuperaReader(query, conexaoTemp))
				{
					if (reader.Read())
					{
						return reader.GetDecimal(reader.GetOrdinal("cg2_acrescimocotacao"));
					}
					return 0;
				}
			}
			catch (System.Exception ex)
			{
				EvneNex.DB.DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
				throw;
			}
		}

		public void VinculadoCentralDistribuicao()
		{
			try
			{
				string query = "select cg2_cod, cg2_codcondpag, cg2_nome";
				query += " from cg2";
				query += " inner join empresa on empresa.emp_cgc = cg2.cg2_cgc";
				// Joins cg2 to empresa on CNPJ and keeps companies with emp_centdist = 1; only the
				// first row returned is loaded.
				query += " where empresa.emp_centdist = 1";

				using (System.Data.IDbConnection conexaoTemp = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
				using (System.Data.IDataReader reader = EvneNex.DB.DBHelper.RecuperaReader(query, conexaoTemp))
				{
					CarregarObjeto(reader);
				}
			}
			catch (System.Exception ex)
			{
				// Errors are logged but not rethrown, so the instance keeps its default values.
				EvneNex.DB.DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
			}
		}

		public void CarregarObjeto(System.Data.IDataReader reader)
		{
			// With no row, every field keeps its current value.
			if (!reader.Read())
			{
				return;
			}

			Codigo = reader.GetInt32(reader.GetOrdinal("cg2_cod"));
			CondicaoPagamento.CarregarObjeto(reader.GetInt32(reader.GetOrdinal("cg2_codcondpag")));
			Nome = reader.GetString(reader.GetOrdinal("cg2_nome"));
		}

		public static int RecuperaCodigoPeloCNPJ(string cnpj)
		{
			try
			{
				string query = "select cg2_cod from cg2 where cg2_cgc = '" + LinearMonitorCommons.DB.DBHelper.TrataCaracteresEspeciaisBD(cnpj) + "'";
				using (System.Data.IDbConnection conexaoTemp = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
				using (System.Data.IDataReader reader = EvneNex.DB.DBHelper.RecuperaReader(query, conexaoTemp))
				{
					if (reader.Read())
					{
						return reader.GetInt32(reader.GetOrdinal("cg2_cod"));
					}
					return 0;
				}
			}
			catch (System.Exception ex)
			{
				EvneNex.DB.DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
				throw;
			}
		}

		#endregion
	}
}
