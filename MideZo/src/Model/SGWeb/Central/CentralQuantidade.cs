/*
 * Fetches pending quantity launches from the remote API and later reports them back as integrated.
 * The constructor performs a GET for the first page and copies its Content, so creating an
 * instance already does network I/O. After the items are processed,
 * AtualizarItensIntegradosNoSGWeb sends that same item list back in a PUT.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;
using System;
using MideZo.Model.SGWeb;
using LinearMonitorCommons.Model;

namespace MideZo.Model.SGWeb.Central
{
    [DataContractAttribute]
    public class CentralQuantidade
    {
        /// <summary>
        /// Objeto básico do retorno
        /// </summary>
        [DataMember(Name = "content")]
        public Content Content { get; set; }

        public CentralQuantidade()
        {
            try
            {
                this.Content = new Content();
                this.Content.Paginacao = new Paginacao();
                this.Content.Itens = new List<Itens>();
                // Only page 0 with at most 10 items is requested, so each instance carries no more
                // than 10 launches.
                string parametros = "?IndexFrom=0&PageIndex=0&PageSize=10";
                CentralQuantidade itensIntegrar = BaseModel.DeserializeJSon<CentralQuantidade>(Http.Get(string.Format("{0}{1}{2}", Http.BaseUrl, EndPoint.GET_LANCAMENTOS_PENDENTES, parametros)));
                this.Content.Paginacao = itensIntegrar.Content.Paginacao;
                this.Content.Itens = itensIntegrar.Content.Itens;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Atualiza na API SGWEB quais foram os itens que foram efetivamente removidos e deixar como não integrados
        /// </summary>
        public void AtualizarItensIntegradosNoSGWeb()
        {
            try
            {
                // A null list skips the request entirely; an empty list still sends [].
                if (this.Content.Itens != null)
                {
                    System.Net.Http.HttpResponseMessage retorno = Http.Put(string.Format("{0}{1}", Http.BaseUrl, EndPoint.PUT_ITENS_INTEGRADOS), Newtonsoft.Json.JsonConvert.SerializeObject(this.Content.Itens));
                    if (!retorno.IsSuccessStatusCode)
                    {
                        // The response body is read synchronously and placed in the exception
                        // message so the caller sees the server's reply.
                        string erro = retorno.Content.ReadAsStringAsync().Result;
                        throw new System.Exception("Ocorreu um erro ao atualizar um produto integrado na central SGWEB: " + erro);
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
