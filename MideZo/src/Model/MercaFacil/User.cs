/*
 * Checks whether a client belongs to the MercaFacil loyalty program. loyalty_response is both the
 * shape of the JSON reply and the caller that requests it: ValidarClienteMercaFacil builds the
 * loyalty URL from the integration's base URL and the client id, makes a GET for the given store,
 * deserializes the body into loyalty_response and returns its loyalty flag. User is the nested
 * user object in that reply.
 */
using System;

namespace MideZo.Model.MercaFacil
{
    public class User
    {
        public string person_type { get; set; }
        public string name { get; set; }
        public string birth_date { get; set; }
        public string document_no { get; set; }
    }

    public class loyalty_response
    {
        public bool loyalty { get; set; }
        public User user { get; set; }
        public string requestId { get; set; }
        public string datetime { get; set; }

        public bool ValidarClienteMercaFacil(string clientId, int filial)
        {
            try
            {

                Integracao integracaoMercaFacil = new Integracao(Integracao.IdIntegracao.MercaFacil);
                string routeLoyaltyClient = integracaoMercaFacil.BaseUrl + $"v1/loyalty/{clientId}";
                // An empty client id returns false without making a request; the URL above is
                // still built first.
                if (clientId.ToString() != "")
                {
                    return Newtonsoft.Json.JsonConvert.DeserializeObject<loyalty_response>(Http.Get(routeLoyaltyClient, "", filial).Content.ReadAsStringAsync().Result).loyalty;
                }
                return false;
            }
            catch (Exception ex)
            {
                throw;
            }
        }
    }
}
