/*
 * Handles the VipCommerce store integration, and the class also serves as the shape of the
 * store-list API response, which Newtonsoft.Json deserializes using the DataMember names.
 * RecuperaEmpresasConfiguradas reports which companies have the integration fully configured.
 * RecuperaLoja maps a CNPJ to a store id, asking the API through RecuperaIdLoja only on the first
 * request for each CNPJ and caching the answer in a static dictionary.
 */
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Runtime.Serialization;
using EvneNex.DB;

namespace MideZo.Model.VipCommerce.Api
{
    [DataContract]
    public class FilialVipCommerce : BaseModel
    {
        #region propriedade voltadas para Requisição da Api   

        [DataMember(Name = "success")]
        public bool Success { get; set; }

        [DataMember(Name = "data")]
        public IList<Lojas> Lojas { get; set; }

        [DataMember(Name = "pagination")]
        public Pagination Pagination { get; set; }       

        #endregion

        #region Busca

        /// <summary>
        /// Returns the enabled VipCommerceApi companies as one comma-separated string of codes,
        /// such as "1,3", counting only rows with non-empty username, pwd, observacao and base_url.
        /// GROUP_CONCAT yields NULL when no row matches, which becomes an empty string.
        /// </summary>
        public static string RecuperaEmpresasConfiguradas()
        {
            try
            {
                string query = @"SELECT GROUP_CONCAT(b.emp_codigo) AS codigos_empresas
								 FROM integracao a
								 INNER JOIN empresa b ON b.emp_codigo = a.filial
								 WHERE a.habilitado = 1 AND a.nome_integracao = 'VipCommerceApi' AND a.username <> '' AND a.pwd <> '' AND a.observacao <> '' AND a.base_url <> ''";

                using (IDbConnection conexao = EvneNex.DB.DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader dr = EvneNex.DB.DBHelper.RecuperaReader(query, conexao))
                    {
                        if (dr.Read() && !dr.IsDBNull(0))
                        {
                            return dr.GetString(0);
                        }
                        else
                        {
                            return "";
                        }
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        private static Dictionary<string, long> idLojas = new Dictionary<string, long>();

        /// <summary>
        /// Recupera o Id da Loja e registra em cache para utilizar nas próximas verificações
        /// </summary>
        /// <param name="cnpj"></param>
        /// <returns></returns>
        public static long RecuperaLoja(string cnpj)
        {
            try
            {
                long idLoja;
                // A failed lookup throws before Add, so only successful ids are cached and a
                // failing CNPJ is retried on the next call.
                if (!idLojas.TryGetValue(cnpj, out idLoja))
                {
                    idLoja = RecuperaIdLoja(cnpj);
                    idLojas.Add(cnpj, idLoja);
                }
                return idLoja;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Requests the GET_CENTRAL_DISTRIBUICAO endpoint formatted with the CNPJ, then returns the
        /// id of the first store in the response whose Cnpj equals the argument exactly. A
        /// non-success status throws with the response body as the message, and a success with no
        /// matching store also throws. The response body is read by blocking on its task.
        /// </summary>
        private static long RecuperaIdLoja(string cnpj)
        {
            try
            {
                var integracao = new Integracao(Integracao.IdIntegracao.VipCommerceApi);

                var respLoja = RequisicaoHttp.Http.Get(string.Format("{0}{1}", integracao.BaseUrl, string.Format(RequisicaoHttp.EndPoint.GET_CENTRAL_DISTRIBUICAO, cnpj)));
                if (respLoja.IsSuccessStatusCode)
                {
                    var filiais = Newtonsoft.Json.JsonConvert.DeserializeObject<FilialVipCommerce>(respLoja.Content.ReadAsStringAsync().Result);
                    List<Lojas> lojasEncontradas = filiais.Lojas.Where(x => x.Cnpj == cnpj).ToList();
                    if (lojasEncontradas.Count > 0)
                    {
                        return lojasEncontradas.First().Id;
                    }
                    else
                    {
                        throw new Exception("Para o usuário e senha cadastrado, não foi encontrada nenhuma loja cujo CNPJ exista no cadastro de empresas do DorvaTro");
                    }
                }
                else
                {
                    throw new Exception(respLoja.Content.ReadAsStringAsync().Result);
                }

            }
            catch (Exception ex)
            {
                throw ex;
            }

        }
        #endregion
    }
}
