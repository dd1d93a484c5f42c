/*
 * Keeps a database log of XML files whose transmission failed, in table
 * xml_com_erro_na_transmissao, keyed by file name, with error code, message, last attempt time and
 * attempt count. TrataErro turns a WebException into a log entry, saves it through Gravar and
 * moves the file into an erro subfolder. Gravar either updates the existing row for the same file
 * and adds one to its count, or inserts a new row. ListaXMLs returns the files still due for a
 * retry.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Net;
using System.Reflection;
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;

namespace MideZo.Model
{
	public class LogXML : BaseModel
	{
		public string XML { get; set; }

		public string Mensagem { get; set; }

		public int CodigoErro { get; set; }

		public int QuantidadeTransmissoes { get; set; }

		public System.DateTime DataUltimaTransmissao { get; set; }

		/// <summary>
		/// Both constructors set the table name, its id column and the auto-increment id that
		/// BaseModel saves against.
		/// </summary>
		public LogXML()
		{
			NomeCampoId = "id";
			NomeTabela = "xml_com_erro_na_transmissao";
			IdAutoIncrement = true;
		}

		public LogXML(string xml)
		{
			NomeCampoId = "id";
			NomeTabela = "xml_com_erro_na_transmissao";
			IdAutoIncrement = true;

			XML = xml;
		}

		#region Métodos Privados

		public static List<string> ListaXMLs(string path)
		{
			List<string> lista = new List<string>();
			try
			{
				// Retries only files tried fewer than 21 times with an error code from 400 to 599.
				// This range includes the 599 that TrataErro uses when there was no HTTP response.
				string sql = "select * from xml_com_erro_na_transmissao where quantidade_de_transmissoes < 21 and codigo_do_erro between 400 and 599";
				using (System.Data.IDbConnection conexaoTemp = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
				using (System.Data.IDataReader reader = EvneNex.DB.DBHelper.RecuperaReader(sql, conexaoTemp))
				{
					while (reader.Read())
					{
						// The xml column holds the file name, which is joined to path with a
						// backslash.
						string arquivo = path + "\\" + reader.GetString(reader.GetOrdinal("xml"));

						lista.Add(arquivo);
					}
				}
			}
			catch (System.Exception ex)
			{
				EvneNex.DB.DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
			}

			return lista;
		}

		private void EnviarParaPastaErro(DocumentoXMList xml)
		{
			// Returns early when the folder already contains "erro" after its first character, so
			// a file retried from C:\xml\erro is not moved again. A folder path starting with
			// "erro" does not match, because IndexOf then returns 0.
			if (xml.documentos[0].DiretorioArquivo.IndexOf("erro") > 0)
			{
				return;
			}

			if (!Directory.Exists(xml.documentos[0].DiretorioArquivo + "\\erro"))
			{
				Directory.CreateDirectory(xml.documentos[0].DiretorioArquivo + "\\erro");
			}

			System.IO.File.Move(xml.documentos[0].DiretorioArquivo + "\\" + xml.documentos[0].NomeArquivo, xml.documentos[0].DiretorioArquivo + @"\erro\" + xml.documentos[0].NomeArquivo);
		}

		public static void TrataErro(WebException ex, DocumentoXMList xml)
		{
			LogXML log = new LogXML();
			using (WebResponse response = ex.Response)
			{
				HttpWebResponse httpResponse = (HttpWebResponse)response;
				// With no HTTP response, such as a connection failure, the exception message is
				// kept and code 599 is used.
				if (httpResponse == null)
				{
					log.Mensagem = ex.Message;
					log.XML = xml.documentos[0].NomeArquivo;
					log.CodigoErro = 599;
				}
				else
				{
					using (Stream streamData = httpResponse.GetResponseStream())
					{
						if (streamData.CanRead)
						{
							using (StreamReader reader = new StreamReader(streamData))
							{
								log.Mensagem = reader.ReadToEnd();
							}
						}
						else
						{
							log.Mensagem = ex.Message;
						}
						// The HTTP status code becomes the error code, for example 404 or 500.
						log.CodigoErro = (int)httpResponse.StatusCode;
					}
				}
			}

			log.XML = xml.documentos[0].NomeArquivo;
			log.DataUltimaTransmissao = System.DateTime.Now;
			// Gravar returns true whenever it completes, so the file is moved after every save
			// that does not throw.
			if (log.Gravar())
			{
				log.EnviarParaPastaErro(xml);
			}
		}

		public static void Excluir(DocumentoXMList xml)
		{
			System.IO.File.Delete(xml.documentos[0].DiretorioArquivo + "\\" + xml.documentos[0].NomeArquivo);
		}

		#endregion

		/// <summary>
		/// Looks up an existing row for the same XML name in a separate instance. If one exists,
		/// this object takes its id and current values and saves by id with the count raised by
		/// one, so 3 becomes 4; once the count reaches 21, ListaXMLs no longer lists the file.
		/// Otherwise the fields are inserted without a count field.
		/// </summary>
		public bool Gravar()
		{
			LogXML temp = new LogXML();

			campos.Clear();
			campos.Add(new Campo("xml", this.XML));
			campos.Add(new Campo("mensagem", this.Mensagem));
			campos.Add(new Campo("codigo_do_erro", this.CodigoErro, "Integer"));
			campos.Add(new Campo("data_da_ultima_transmissao", this.DataUltimaTransmissao, "DateTime"));

			if (temp.CarregaObjeto(this.XML))
			{
				this.Id = temp.Id;
				this.QuantidadeTransmissoes = temp.QuantidadeTransmissoes + 1;
				this.camposCorrentes = temp.camposCorrentes;
				campos.Add(new Campo("quantidade_de_transmissoes", this.QuantidadeTransmissoes, "Integer"));

				base.Salvar(this, "id = " + this.Id);
			}
			else
			{
				base.Salvar(this);
			}

			return true;
		}

		public bool Excluir()
		{
			// Removes this file's log row, matched by its name.
			ExecutaQuery("delete from xml_com_erro_na_transmissao where xml = '" + DBHelper.TrataCaracteresEspeciaisBD(XML) + "'");
			return true;
		}

		/// <summary>
		/// Fills this instance from the row with the given file name and returns true. It returns
		/// false when no row exists or on an error, which is logged; in both cases Gravar then
		/// inserts a new row.
		/// </summary>
		private bool CarregaObjeto(string xml)
		{
			try
			{
				string sql = "select * from xml_com_erro_na_transmissao where xml = '" + DBHelper.TrataCaracteresEspeciaisBD(xml) + "'";
				using (System.Data.IDbConnection conexaoTemp = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
				using (System.Data.IDataReader reader = EvneNex.DB.DBHelper.RecuperaReader(sql, conexaoTemp))
				{
					if (reader.Read())
					{
						this.Id = reader.GetInt32(reader.GetOrdinal("id"));
						this.XML = reader.GetString(reader.GetOrdinal("xml"));
						this.CodigoErro = reader.GetInt32(reader.GetOrdinal("codigo_do_erro"));
						this.DataUltimaTransmissao = reader.GetDateTime(reader.GetOrdinal("data_da_ultima_transmissao"));
						this.Mensagem = reader.GetString(reader.GetOrdinal("mensagem"));
						this.QuantidadeTransmissoes = reader.GetInt32(reader.GetOrdinal("quantidade_de_transmissoes"));
						this.AlimentaValoresCorrentes(reader);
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
