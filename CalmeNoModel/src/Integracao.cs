/*
 * Loads a payment integration's client id, secret and base URL from the integracao table. The row
 * is selected by the Pagamento value's name and, when a branch is given, by branch. Both
 * constructors load straight away, and RecarregarDados can be called again to refresh the
 * properties.
 */
using CalmeNo.Enums;
using CalmeNo.Exceptions;
using RenveLio.Logging;
using CalmeNo.Logging.Shipay;
using CalmeNo.Model.Shipay;
using CalmeNo.Model.Shipay.Autenticacao;
using System;
using System.Data;
using System.Runtime.Serialization;

namespace CalmeNo.Model
{
    public class Integracao
    {
        readonly String _nomeIntegracao;
        readonly int _filial;

        public Integracao(Pagamento pagamento, int filial)
        {
            _nomeIntegracao = pagamento.ToString();
            _filial = filial;

            // Carregar os dados da integração cadastrada na base.
            this.RecarregarDados();
        }

        /// <summary>
        /// RecarregarDados runs before _filial is assigned, while the field still holds its default
        /// 0, so no branch filter is applied.
        /// </summary>
        [Obsolete("Construtor descontinuado, use o construtor \"Integracao(Pagamento pagamento, int filial)\" ao invés deste.")]
        public Integracao(Pagamento pagamento)
        {
            _nomeIntegracao = pagamento.ToString();

            // Carregar os dados da integração cadastrada na base.
            this.RecarregarDados();

            _filial = 0;
        }

        [DataMember(Name = "client_id")]
        public String ClientId { get; set; }

        [DataMember(Name = "client_secret")]
        public String ClientSecret { get; set; }

        [DataMember(Name = "base_url")]
        public String BaseUrl { get; set; }

        public void RecarregarDados()
        {
            try
            {
                String SQL = "select * from integracao "
                           + "where nome_integracao = '" + _nomeIntegracao + "' ";
                                   
                // Branch 0 means no filter. Otherwise a row for that branch or for 999 matches,
                // and with limit 1 and no ordering the database decides which of the two comes
                // back.
                if(_filial != 0)
                    SQL += $" and (filial = {_filial} or filial = 999) ";

                SQL += " limit 1";

                // buscar as integrações cadastradas para este meio de pagamento.
                foreach (DataRow row in GalvaLia.Data.Model.BaseModel.ExecutaQueryDTPlu(SQL).Rows)
                {
                    ClientId     = row["client_id"].ToString();
                    ClientSecret = row["client_secret"].ToString();
                    
                    String url = row["base_url"].ToString().Trim();
                    // Ensures a trailing slash so relative paths can be appended: "abc" becomes
                    // "abc/" and "abc/" stays.
                    BaseUrl = url.EndsWith("/") ? url : $"{url}/";
                }

                // Se não encontrar, lança um erro mostrando que a integração não foi feita.
                if (String.IsNullOrWhiteSpace(ClientSecret) && String.IsNullOrWhiteSpace(ClientId) && String.IsNullOrWhiteSpace(BaseUrl))
                    throw new IntegracaoNaoCadastradaException(_nomeIntegracao);
            }
            catch (BusinessException)
            {
                throw;
            }
            catch (Exception e)
            {
                Logger<ShipayDatabaseLogger>.LogError(
                    e,
                    $"Erro inesperado ao recarregar dados da integracao {_nomeIntegracao}",
                    true
                );
                throw;
            }
        }
    }
}
