/*
 * Wraps one XML document in a JSON body with an "invoices" array and posts it to an upload
 * service. Only Chave and ConteudoXML are serialized, as "key" and "content". The file name and
 * folder are kept out of the JSON and are used only to delete or move the local file. Transmitir
 * treats the code "U" in the first response detail as success. Any other code is raised as a
 * WebException, handled by LogXML.TrataErro along with transport errors, and makes the method
 * return false.
 */
using System.Runtime.Serialization;
using System.Security.Cryptography;
using System.Collections.Generic;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System.Xml.Serialization;
using System.Net;
using System.IO;

namespace MideZo.Model
{
	[DataContract]
	public class DocumentoXMList
	{
		[DataMember(Name = "invoices")]
		public List<DocumentoXML> documentos = new List<DocumentoXML>();

		public DocumentoXMList(DocumentoXML doc)
		{
			this.documentos.Add(doc);
		}

		public bool Transmitir()
		{
			HttpWebResponse response = null;
			try
			{
				// Token.Recuperar runs before Token.Chave is read to build the request headers.
				MideZo.Modules.Processamentos.Interno.Token.Recuperar();

				List<KeyValuePair<string, string>> headers = MideZo.Core.Modules.Tarefas.HttpRequest.LinearXmlHeaders(MideZo.Modules.Processamentos.Interno.Token.Chave);

				string url = "http://203.0.113.10/grc/services/1.0/einvoice/upload";
				string parameters = BaseModel.ToJson(this);
				response = MideZo.Core.Modules.Tarefas.HttpRequest.Request(url, parameters, headers, "POST");
				using (StreamReader reader = new StreamReader(response.GetResponseStream()))
				{
					ResponseArmazenagemXML obj = Util.DeserializeJSon<ResponseArmazenagemXML>(reader.ReadToEnd());
					if (obj.Response[0].Detail.Code == "U")
					{
						return true;
					}
					else
					{
						// The response is attached to the exception, so LogXML.TrataErro records
						// its HTTP status code rather than the 599 it uses when there is no
						// response.
						throw new WebException(obj.Response[0].Detail.mensagem, null, WebExceptionStatus.Success, response);
					}
				}
			}
			catch (WebException ex)
			{
				// Only WebException is caught here; other exceptions reach the caller.
				LogXML.TrataErro(ex, this);
			}

			return false;
		}

		public void Excluir()
		{
			// Deletes the file of the first document only, joining folder and name with a
			// backslash.
			System.IO.File.Delete(this.documentos[0].DiretorioArquivo + @"\" + this.documentos[0].NomeArquivo);
		}
	}

	[DataContract]
	public class DocumentoXML
	{
		[DataMember(Name = "key")]
		public string Chave { get; set; }

		[DataMember(Name = "content")]
		public string ConteudoXML { get; set; }

		[IgnoreDataMember]
		public string NomeArquivo { get; set; }

		[IgnoreDataMember]
		public string DiretorioArquivo { get; set; }

		public DocumentoXML(string chave, string content, string nomeArquivo, string diretorioArquivo)
		{
			this.Chave = chave;
			this.ConteudoXML = content;
			this.NomeArquivo = nomeArquivo;
			this.DiretorioArquivo = diretorioArquivo;
		}
	}
}
