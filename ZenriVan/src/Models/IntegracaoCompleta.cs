using ZenriVan.Enums;
using System.Runtime.Serialization;
namespace ZenriVan.Models
{
    /// <summary>
    /// Representa todos os campos que uma integração pode ter
    /// </summary>
    public class IntegracaoCompleta
    {
        [DataMember(Name = "ID")]
        public int Id { get; set; }

        /// <summary>
        /// Read-only and derived from TipoIntegracao, so changing the enum's numeric values changes
        /// this id.
        /// </summary>
        [DataMember(Name = "id_integracao")]
        public int IdIntegracao { get => (int)TipoIntegracao; }

        [DataMember(Name = "tipo_integracao")]
        public TipoIntegracao TipoIntegracao { get; set; }

        /// <summary>
        /// Also derived from TipoIntegracao, through the same ToNomeIntegracao lookup that
        /// Integracao uses for its nome_integracao query. It cannot be set independently.
        /// </summary>
        [DataMember(Name = "nome_integracao")]
        public string NomeIntegracao { get => TipoIntegracao.ToNomeIntegracao(); }

        [DataMember(Name = "base_url")]
        public string BaseUrl { get; set; }

        [DataMember(Name = "nome")]
        public string Nome { get; internal set; }

        [DataMember(Name = "habilitado")]
        public bool Habilitado { get; set; }
        #region

        [DataMember(Name = "FILIAL")]
        public int Filial { get; set; }
        #endregion

        #region
        /// <summary>
        /// Client ID utilizado nas requisições HTTP
        /// </summary>
        [DataMember(Name = "client_id")]
        public string ClientId { get; set; }

        /// <summary>
        /// Client secret utilizado nas requisições HTTP
        /// </summary>
        [DataMember(Name = "client_secret")]
        public string ClientSecret { get; set; }
        #endregion

        #region
        /// <summary>
        /// Token utilizado para criar webtoken e validar session
        /// </summary>
        [DataMember(Name = "token")]
        public string Token { get; set; }
        #endregion

        #region
        /// <summary>
        /// Username 
        /// </summary>
        [DataMember(Name = "username")]
        public string Username { get; set; }
        /// <summary>
        /// Client Password 
        /// </summary>
        [DataMember(Name = "pwd")]
        public string Password { get; set; }
        #endregion

        [DataMember(Name = "versao")]
        public string Versao { get; set; }
    }
}
