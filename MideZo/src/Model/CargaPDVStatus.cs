/*
 * Reads a return file sent by a register and stores it as a row of carga_pdv_status. The
 * constructor parses the file: the first line gives the load control number, the second and third
 * lines give MD5Cupom and MD5Exe, and the last three characters of the path give the register.
 * When the first line is not numeric, the control number falls back to the newest load in status 2
 * of the type derived from the file name, and the message is set to mark the register as outdated.
 * Gravar then writes the row with status 1 and the current time for receipt and processing.
 */
using System;
using System.IO;
using System.Data;
using System.Text;
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;

namespace MideZo.Model
{
	public class CargaPDVStatus
	{
		public long Controle { get; set; }
		public string Caixa { get; set; }
		public string Mensagem { get; set; }
		public string MD5Exe { get; set; }
		public string MD5Cupom { get; set; }

		#region Métodos Privados

		public CargaPDVStatus(string caminhoArquivo, string nomeArquivo)
		{
			string[] arquivo = System.IO.File.ReadAllLines(caminhoArquivo);

			string controle = arquivo[0];

			if (arquivo[0].Length >= 10)
				controle = controle.Substring(0, 10);

			if (long.TryParse(controle, out long casasTemp))
			{
				this.Controle = casasTemp;
				Mensagem = "";
			}
			else
			{
				Controle = RecuperaUltimoControlePorTipoRetorno(nomeArquivo);
				Mensagem = "PDV Desatualizado";
				TrataErro.EscreverLog(@"Mensagem Leitura de retorno : " + Mensagem);
			}

			// A path ending in "RET.001" yields the register "001".
			this.Caixa = caminhoArquivo.Substring(caminhoArquivo.Length - 3, 3);
			this.MD5Cupom = arquivo[1];
			this.MD5Exe = arquivo[2];
		}
		public void Gravar()
		{
			StringBuilder update = new StringBuilder("replace into carga_pdv_status set ");
			update.Append($" controle = {this.Controle},");
			update.Append($" caixa = '{DBHelper.TrataCaracteresEspeciaisBD(this.Caixa)}',");
			update.Append($" data_hora_recebimento = Now(),");
			update.Append($" data_hora_processamento = Now(),");
			update.Append($" status = 1,");
			update.Append($" mensagem = '{DBHelper.TrataCaracteresEspeciaisBD(this.Mensagem)}',");
			update.Append($" md5_exe = '{DBHelper.TrataCaracteresEspeciaisBD(this.MD5Exe.Trim())}', ");
			update.Append($" md5_cupom = '{DBHelper.TrataCaracteresEspeciaisBD(this.MD5Cupom.Trim())}'");

			BaseModel.ExecutaQuery(update.ToString());
		}
		
		/// <summary>
		/// Returns 0 when there is no load of that type in status 2 (max gives null) or on any
		/// error, which is logged.
		/// </summary>
		private long RecuperaUltimoControlePorTipoRetorno(string nomeArquivo)
		{
			try
			{
				long tipoCarga = CargaPDVTipos.TipoPorArquivoRetorno(nomeArquivo);

				string Query = $"select max(controle) as ultimo_controle from carga_pdv where tipo_carga = {tipoCarga}";
				Query += " and status = 2";

				using (System.Data.IDbConnection conexaoTemp = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
				using (System.Data.IDataReader reader = EvneNex.DB.DBHelper.RecuperaReader(Query, conexaoTemp))
				{
					if (reader.Read() && !reader.IsDBNull(reader.GetOrdinal("ultimo_controle")))
					{
						return reader.GetInt64(reader.GetOrdinal("ultimo_controle"));
					}
				}
			}
			catch (Exception ex)
			{
				EvneNex.DB.DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
			}

			return 0;
		}
		#endregion
	}
}
