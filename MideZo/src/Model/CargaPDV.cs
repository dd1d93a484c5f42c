/*
 * Fetches the PDV loads that are due for one store, writes each stored file blob to a temporary
 * file, checks it against its stored SHA-256 hash, and then records how each load ends. Pendentes
 * is the entry point: it selects rows of carga_pdv with status 1, a blob and a non-empty hash, and
 * for each row calls GerarArquivo and then ValidaHash on the written path. The instance methods
 * later update that same row by Controle: RegistrarExecucao sets a given status and drops the
 * blob, and RegistrarFalha sets status 4 with the error text. RegistrarFinalizacao sets status 5
 * once every register listed in caixas_envio has a row in carga_pdv_status, or once the load is
 * old enough.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;

namespace MideZo.Model
{
	public class CargaPDV
	{
		public long Controle { get; set; }
		public int EmpresaCodigo { get; set; }
		public int Status { get; set; }
		public int TipoCarga { get; set; }
		public string CaixasEnvio { get; set; }
		public string CaminhoArquivo { get; set; }
		public bool HashValido { get; set; }
		public string NomeArquivoOriginal { get; set; }

		#region Métodos Públicos

		public string NomeArquivo()
		{
			return NomeArquivo(true);
		}

		/// <summary>
		/// Cuts the name at its last dot, so "carga.lote.zip" becomes "carga.lote". The name must
		/// contain a dot: otherwise LastIndexOf returns -1 and Substring throws.
		/// </summary>
		public string NomeArquivo(bool removerExtensao)
		{
			string name = NomeArquivoOriginal;
			if (removerExtensao)
			{
				name = NomeArquivoOriginal.Substring(0, NomeArquivoOriginal.LastIndexOf("."));
			}
			return name;
		}

		/// <summary>
		/// Besides the new status, the blob column is set to null, so the file content does not
		/// stay in the row once the load has run.
		/// </summary>
		public void RegistrarExecucao(int status)
		{
			string query;
			query = "update carga_pdv set status = " + status + ", arquivo = null where controle = " + this.Controle;
			BaseModel.ExecutaQuery(query);
		}

		public void RegistrarFalha(Exception ex, int iProcesso)
		{
			// Message and stack trace are each passed through TrataCaracteresEspeciaisBD before
			// being placed inside the quoted mensagem literal below.
			string mensagem = DBHelper.TrataCaracteresEspeciaisBD(ex.Message) + "\n" + DBHelper.TrataCaracteresEspeciaisBD(ex.StackTrace);
			
			BaseModel.ExecutaQuery("update carga_pdv set status = 4, mensagem = '" + mensagem + "' where controle = " + this.Controle);

			// Also clears the running flag of the monitor process given by iProcesso, so that
			// process is no longer marked as running after the failure.
			BaseModel.ExecutaQuery("update monitor_processamentos set running = 0 where id_processamento in ( " + iProcesso + " ) ");
		}

		/// <summary>
		/// Reads the registers listed in caixas_envio and the registration time, then compares the
		/// size of that list with the number of status rows those registers have returned for this
		/// controle.
		/// </summary>
		public static void RegistrarFinalizacao(long controle)
		{
			try
			{
				StringBuilder Query = new StringBuilder("select caixas_envio, data_hora_cadastro" +
					$" from carga_pdv where controle = {controle} ");

				using (System.Data.IDbConnection conexaoTemp = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
				using (System.Data.IDataReader reader = EvneNex.DB.DBHelper.RecuperaReader(Query.ToString(), conexaoTemp))
				{
					while (reader.Read())
					{
						string[] paracerOriginal = reader.GetString(reader.GetOrdinal("caixas_envio")).Split(',');
						DateTime dataCadastro = reader.GetDateTime(reader.GetOrdinal("data_hora_cadastro"));
						// A load stays pending only while some register has not reported and the
						// load is under 5 whole days old. With caixas_envio "001,002,003": 2
						// status rows at 3 days skip the row, while 2 rows at 6 days, or 3 rows at
						// any age, fall through to status 5.
						if (paracerOriginal.Length != QuantidadeCaixasAtualizados(paracerOriginal, controle))
						{
							if ((DateTime.Now - dataCadastro).Days < 5)
							{
								continue;
							}
						}

						Query = new StringBuilder("update carga_pdv set arquivo = null, arquivo_hash = null, status = 5 ");

						// From 30 whole days on, a note is appended to the existing message,
						// whether or not all registers reported.
						if ((DateTime.Now - dataCadastro).Days >= 30)
						{
							Query.Append(", mensagem = Concat(mensagem,'\n','Finalizado por Pendência após de retorno de caixa') ");
						}
						Query.Append($"where controle = {controle}");
						BaseModel.ExecutaQuery(Query.ToString());
					}
				}
			}
			catch (Exception ex)
			{
				EvneNex.DB.DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
				// The error is logged and then rethrown, so the caller still sees the failure.
				throw;
			}

		}

		/// <summary>
		/// Lists the loads due for the store: scheduled at or before now, with company code equal
		/// to loja.Codigo, status 1, a blob and a non-empty hash. Each returned item already has
		/// its file on disk and HashValido set.
		/// </summary>
		public static List<CargaPDV> Pendentes(LojaCarga loja)
		{
			List<CargaPDV> lista = new List<CargaPDV>();

			try
			{
				StringBuilder Query = new System.Text.StringBuilder("select controle,emp_codigo, status,tipo_carga, caixas_envio,arquivo_tamanho, arquivo, arquivo_hash,arquivo_nome from carga_pdv ");
				Query.Append($" where data_hora_carga <= '{System.DateTime.Now:yyyy-MM-dd HH:mm:ss}' and emp_codigo = {Convert.ToInt32(loja.Codigo)} ");
				Query.Append(" and status = 1 and not arquivo is null and arquivo_hash <> ''");

				// When the parameter EXP_TIPO is 3, the scale and query-terminal load types are
				// left out of the result.
				if (LinearMonitorCommons.Helper.RecuperarParametro<int>("EXP_TIPO") == 3)
				{
					Query.Append($" and tipo_carga not in ({CargaPDVTipos.BALANCA}, {CargaPDVTipos.TERMINAL_CONSULTA})");
				}

				using (System.Data.IDbConnection conexaoTemp = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
				using (System.Data.IDataReader reader = DBHelper.RecuperaReader(Query.ToString(), conexaoTemp, 0, CommandBehavior.SequentialAccess))
				{
					while (reader.Read())
					{
						// The reader uses SequentialAccess, so the columns must be read in the
						// order of the select list; keep these reads in that order when adding
						// columns.
						long controle = reader.GetInt64(reader.GetOrdinal("controle"));
						int empCodigo = reader.GetInt32(reader.GetOrdinal("emp_codigo"));
						int status = reader.GetInt32(reader.GetOrdinal("status"));
						int tipo_carga = reader.GetInt32(reader.GetOrdinal("tipo_carga"));
						string caixaEnvio = (string)DBHelper.RecuperaCampoReader(reader, "caixas_envio");
						int arquivo_tamanho = reader.GetInt32(reader.GetOrdinal("arquivo_tamanho"));
						byte[] arquivo = (byte[])reader["arquivo"];
						string arquivo_hash = reader.GetString(reader.GetOrdinal("arquivo_hash"));
						string arquivo_nome = reader.GetString(reader.GetOrdinal("arquivo_nome"));

						// GerarArquivo returns null when writing fails. ValidaHash then throws on
						// the null path, which ends the loop.
						string caminho = GerarArquivo(arquivo, arquivo_tamanho, empCodigo);

						CargaPDV cargaPDV = new CargaPDV
						{
							Controle = controle,
							EmpresaCodigo = empCodigo,
							Status = status,
							TipoCarga = tipo_carga,
							CaixasEnvio = caixaEnvio,
							CaminhoArquivo = caminho,
							HashValido = ValidaHash(caminho, arquivo_hash),
							NomeArquivoOriginal = arquivo_nome
						};

						lista.Add(cargaPDV);
					}
				}
			}
			catch (Exception ex)
			{
				// Any exception ends the loop and is logged but not rethrown, so the loads
				// collected so far are returned.
				EvneNex.DB.DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
			}

			return lista;
		}

		/// <summary>
		/// Counts the rows in carga_pdv_status for this controle whose caixa is one of the expected
		/// registers. The names are joined with commas and placed unquoted in an in list. Returns 0
		/// on an empty list or on any error.
		/// </summary>
		private static int QuantidadeCaixasAtualizados(string[] caixasPrevistos, long controle)
		{
			try
			{
				string caixas = "";
				foreach (string caixa in caixasPrevistos)
				{
					caixas += caixa + ",";
				}
				// Drops the trailing comma. An empty caixas_envio splits into one empty string,
				// which becomes "," and then "", so the method returns 0 and the load counts as
				// not fully reported.
				if (caixas.Length > 0) caixas = caixas.Substring(0, caixas.Length - 1);
				if (String.IsNullOrEmpty(caixas))
				{
					return 0;
				}
				string sql = $"caixa in ({caixas}) and  controle = {controle}";

				using (System.Data.IDbConnection conexaoTemp = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
				{
					return (int)EvneNex.DB.DBHelper.RecuperaQuantidadeRegistroTabela("carga_pdv_status", conexaoTemp, sql);
				}
			}
			catch (Exception ex)
			{
				EvneNex.DB.DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
			}

			return 0;
		}

		/// <summary>
		/// Hashes the whole file with SHA-256, formats the hash as lowercase hex and compares it
		/// with the stored hash, ignoring case. The file must exist, because it is opened with
		/// FileMode.Open.
		/// </summary>
		private static bool ValidaHash(string caminhoArquivo, string hashArquivo)
		{
			string strHash = "";
			using (FileStream fs = new FileStream(caminhoArquivo, FileMode.Open))
			{
				byte[] hash = SHA256.Create().ComputeHash(fs);
				for (int i = 0; i < hash.Length; i++)
				{
					// Each byte gives two hex digits; for example, 0x0A gives "0a", so the 32-byte
					// hash becomes 64 characters.
					strHash += $"{hash[i]:X2}".ToLower();
				}
			}

			if (strHash.ToLower() == hashArquivo.ToLower())
			{
				return true;
			}

			return false;
		}

		/// <summary>
		/// Writes the first tamanhoArquivo bytes of the blob to CargaTemp\&lt;company code&gt;\
		/// under the application base directory, using a new GUID as the file name for each call.
		/// Returns the full path, or null if the file is missing afterwards or if any step throws,
		/// including when the size is larger than the blob.
		/// </summary>
		private static string GerarArquivo(byte[] arquivo, int tamanhoArquivo, int codigoEmpresa)
		{
			string arquivoGerado = null;

			try
			{
				string nomeArquivo = System.Guid.NewGuid().ToString();

				string caminho = AppDomain.CurrentDomain.BaseDirectory + $@"CargaTemp\{codigoEmpresa}\";

				if (!Directory.Exists(caminho))
				{
					Directory.CreateDirectory(caminho);
				}

				arquivoGerado = caminho + nomeArquivo;

				// Grava no disco
				using (FileStream fs = new FileStream(arquivoGerado, FileMode.OpenOrCreate, FileAccess.Write))
				{
					fs.Write(arquivo, 0, tamanhoArquivo);

					fs.Close();
					fs.Dispose();
				}

				if (!File.Exists(arquivoGerado))
				{
					arquivoGerado = null;
				}
			}
			catch
			{
				arquivoGerado = null;
			}

			return arquivoGerado;
		}

		#endregion
	}
}
