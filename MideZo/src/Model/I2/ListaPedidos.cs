/*
 * Lists the orders the remote service offers for integration and downloads each one to disk.
 * DisponiveisParaIntegracao sends a GET for linear/pedido filtered by situacao=1 and deserializes
 * the JSON list. It then stores the Configuracao on every Pedido, because Download builds its URL
 * and credentials from that value. Download fetches linear/pedido/{Numero} and passes the
 * response's file name and body to ArquivoXml, which writes the file. So the list call has to come
 * before any Download.
 */
using MideZo.Model.I2;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Runtime.Serialization;
using static EvneNex.Repositorio;

namespace MideZo.Model.I2
{
    [DataContract]
    public class ListaPedidos
    {
        [DataMember(Name = "pedidos")]
        public List<Pedido> Pedidos { get; set; }

        [DataMember(Name = "quantidade")]
        public int Quantidade { get; set; }

        [DataMember(Name = "status")]
        public int Status { get; set; }

        [DataMember(Name = "wsid")]
        public int Wsid { get; set; }

        [DataContract]
        public class Pedido
        {
            [DataMember(Name = "data_criacao")]
            public string DataCriacao { get; set; }

            [DataMember(Name = "data_situacao")]
            public string DataSituacao { get; set; }

            [DataMember(Name = "numero")]
            public string Numero { get; set; }

            [DataMember(Name = "situacao_integracao")]
            public int SituacaoIntegracao { get; set; }

            [DataMember(Name = "situacao_integracao_descriçao")]
            public string SituacaoIntegracaoDescricao { get; set; }

            /// <summary>
            /// Not part of the JSON. It stays null after deserialization until
            /// DisponiveisParaIntegracao sets it, and Download needs it.
            /// </summary>
            [IgnoreDataMember]
            public Configuracao configuracao { get; set; }

            public bool Download()
            {                
                string url = configuracao.BaseUrl + "linear/pedido/" + Numero;
                var headers = new Dictionary<string, object>();
                HttpResponseMessage response = Request.Get(url, headers, configuracao);
                if (response.IsSuccessStatusCode)
                {
                    // Needs a Content-Disposition header with a file name. Quotes are stripped and
                    // VENDASWEB becomes VENDAWEB, so "\"VENDASWEB12.xml\"" is saved as
                    // VENDAWEB12.xml.
                    string arquivo = response.Content.Headers.ContentDisposition.FileName.Replace("\"", "").Replace("VENDASWEB", "VENDAWEB");
                    string conteudo = response.Content.ReadAsStringAsync().Result;
                    ArquivoXml ArquivoXml = new ArquivoXml(arquivo, conteudo, configuracao);
                    ArquivoXml.CriarArquivo();
                }
                // True also when the file already existed and was not rewritten. Errors from
                // CriarArquivo propagate as exceptions.
                return response.IsSuccessStatusCode;
            }
        }

        public static ListaPedidos DisponiveisParaIntegracao(Configuracao config)
        {

            // Starts with an empty list, so a non-success status returns an object with zero
            // orders rather than null.
            ListaPedidos pedidos = new ListaPedidos();
            pedidos.Pedidos = new List<Pedido>();

            var headers = new Dictionary<string, object>();
            headers.Add("wsid", "1");

            // The final query is the credential string followed by "&situacao=1", i.e.
            // "?prefixo=..&usuario=..&access_token=..&situacao=1".
            HttpResponseMessage response = Request.Get(config.BaseUrl + "linear/pedido", headers, config, "&situacao=1");
            if (response.IsSuccessStatusCode)
            {
                pedidos = BaseModel.DeserializeJSon<ListaPedidos>(response.Content.ReadAsStringAsync().Result);
                pedidos.Pedidos.ForEach(x => x.configuracao = config);
            }
            return pedidos;
        }
    }
}
