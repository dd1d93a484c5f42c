/*
 * Reads and writes rows of the integracao table, one row per integration kind and branch, and
 * answers whether an integration is configured or hands out its credentials. The
 * CarregaIntegracoes overloads are the only database readers here. The constructors call them and
 * copy the first matching row through PreencheIntegracao, while Gravar writes fields back through
 * the base class's campos list and Salvar. Five integrations are loaded once into static fields
 * when the class is first used and are served from there afterwards. The branch-specific helpers
 * query again on every call.
 */
namespace MideZo.Model
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using System.Text;
    using LinearMonitorCommons.DB;
    using EvneNex.Model;

    public class Integracao : BaseModel
    {
        /// <summary>
        /// The numeric values are what is matched against the id_integracao column, so renumbering
        /// a member changes which rows it finds. NULL (-1) marks an instance built by FabricaPadrao
        /// with no kind.
        /// </summary>
        public enum IdIntegracao
        {
            NULL = -1,

            LECUPON = 1,

            EPROMO = 2,

            Meliuz = 3,

            Ged_Linear = 4,

            SM = 5,

            i2ecommerce = 6,

            Bonds_Club = 7,

            SCUDRA = 8,

            VipCommerceApi = 9,

            MercaFacil = 10,

            PlugBoleto = 11,

            IFood = 12,

            MoviDesk = 13,

            Shipay = 14,

            SITEF = 15,

            IDEVER = 16,

            CresceVendas = 17,

            /// <summary>
            /// Values 18 to 24 are unassigned, so this member sits at 25.
            /// </summary>
            IntegracaoDS = 25,
        }

        /// <summary>
        /// Static initializers run once, on first use of any Integracao member, and each one issues
        /// a database query. The loaded values stay cached for the life of the process, so later
        /// edits to the table are not seen through these fields. If one of these queries throws,
        /// the type initializer fails and Integracao cannot be used in that process.
        /// </summary>
        private static Integracao integracaoVipCommerce = new Integracao(IdIntegracao.VipCommerceApi);

        private static Integracao integracaoSiteMercadoiFood = new Integracao(IdIntegracao.SM);

        private static Integracao integracaoScudra = new Integracao(IdIntegracao.SCUDRA);

        private static Integracao integracaoLecupon = new Integracao(IdIntegracao.LECUPON);

        private static Integracao integracaoEPromo = new Integracao(IdIntegracao.EPROMO);

        /// <summary>
        /// This is not read from the database and not written by Gravar; only FabricaPadrao sets
        /// it.
        /// </summary>
        public IdIntegracao Id_Integracao { get; set; }
        public string Alias { get; set; }
        public int Tecla_Integracao { get; set; }
        public string CnpjMatriz { get; set; }
        public string BaseUrl { get; set; }
        public bool Habilitado { get; set; }
        public string NomeIntegracao { get; set; }
        public int Filial { get; set; }
        public string Usuario { get; set; }
        public string Senha { get; set; }
        public string Observacao { get; set; }
        public string IdCliente { get; set; }
        public string ClienteSecrect { get; set; }
        public string Token { get; set; }
        /// <summary>
        /// Holds dotted version text parsed by GetVersao. It is filled by CarregaIntegracoes but
        /// not copied by the constructors that load by kind.
        /// </summary>
        public string Versao { get; set; }

        public Integracao()
        {
            NomeTabela = "integracao";
            NomeCampoId = "id";
            IdAutoIncrement = true;
        }

        /// <summary>
        /// Loads the first row of the given kind from any branch, because the overload used passes
        /// filial 0 and so adds no branch filter. When no row exists, every property keeps its
        /// default: strings stay null and Habilitado stays false.
        /// </summary>
        public Integracao(IdIntegracao idIntegracao)
        {
            NomeTabela = "integracao";
            NomeCampoId = "id";
            IdAutoIncrement = true;

            var lIntegracao = CarregaIntegracoes(idIntegracao);

            if (lIntegracao.Count > 0)
            {
                PreencheIntegracao(lIntegracao.First());
            }
        }

        /// <summary>
        /// A filial greater than 0 restricts the query to that branch; 0 or a negative value falls
        /// back to any branch.
        /// </summary>
        public Integracao(IdIntegracao idIntegracao, int filial)
        {
            NomeTabela = "integracao";
            NomeCampoId = "id";
            IdAutoIncrement = true;

            var lIntegracao = CarregaIntegracoes(idIntegracao, filial);

            if (lIntegracao.Count > 0)
            {
                PreencheIntegracao(lIntegracao.First());
            }
        }

        /// <summary>
        /// An empty or null Versao yields Version 0.0. Otherwise the text must parse: "2.1" gives
        /// 2.1, while a single number such as "2" or malformed text makes the Version constructor
        /// throw.
        /// </summary>
        public Version GetVersao()
        {
            if (!string.IsNullOrEmpty(Versao))
                return new Version(Versao);

            return new Version();
        }

        /// <summary>
        /// Copies only the connection and credential fields. Id, Versao, Id_Integracao, Alias,
        /// CnpjMatriz and Tecla_Integracao are not taken from the loaded row.
        /// </summary>
        private void PreencheIntegracao(Integracao integracao)
        {
            var d = integracao;
            BaseUrl = d.BaseUrl;
            Habilitado = d.Habilitado;
            NomeIntegracao = d.NomeIntegracao;
            Filial = d.Filial;
            Usuario = d.Usuario;
            Senha = d.Senha;
            Observacao = d.Observacao;
            IdCliente = d.IdCliente;
            ClienteSecrect = d.ClienteSecrect;
            Token = d.Token;
        }

        /// <summary>
        /// Rebuilds campos from scratch so that a previous call leaves no stale entries, then saves
        /// with the criterion "id =" followed by the current Id. The returned key becomes Id, and
        /// success means it is positive. id_integracao is not among the written columns.
        /// </summary>
        public bool Gravar()
        {
            campos.Clear();

            campos.Add(new Campo("habilitado", Habilitado, "Integer"));
            campos.Add(new Campo("filial", Filial, "Integer"));
            campos.Add(new Campo("nome_integracao", NomeIntegracao, "String"));
            campos.Add(new Campo("username", Usuario, "String"));
            campos.Add(new Campo("pwd", Senha, "String"));
            campos.Add(new Campo("token", Token, "String"));
            campos.Add(new Campo("observacao", Observacao, "String"));
            campos.Add(new Campo("client_id", IdCliente, "String"));
            campos.Add(new Campo("client_secret", ClienteSecrect, "String"));
            campos.Add(new Campo("base_url", BaseUrl, "String"));
            campos.Add(new Campo("versao", Versao, "String"));

            Id = Salvar(this, $"id ={Id}");
            return Id > 0;
        }

        /// <summary>
        /// Passing filial 0 skips the branch filter, so every branch of the kind is returned.
        /// </summary>
        public static List<Integracao> CarregaIntegracoes(IdIntegracao idIntegracao, bool apenasHabilitados = false, string versao = "")
        {
            return CarregaIntegracoes(idIntegracao, 0, apenasHabilitados, versao);
        }

        /// <summary>
        /// Ignores the instance it is called on and returns a new object with empty strings and -1
        /// markers. This way, columns left NULL in the database read back as empty text rather than
        /// null.
        /// </summary>
        public Integracao FabricaPadrao()
        {
            return new Integracao
            {
                Id = 0,
                Habilitado = false,
                Filial = -1,
                Id_Integracao = IdIntegracao.NULL,
                NomeIntegracao = string.Empty,
                Usuario = string.Empty,
                Senha = string.Empty,
                Token = string.Empty,
                Observacao = string.Empty,
                BaseUrl = string.Empty,
                Alias = string.Empty,
                CnpjMatriz = string.Empty,
                Tecla_Integracao = -1,
                ClienteSecrect = string.Empty,
                IdCliente = string.Empty,
                Versao = string.Empty,
            };
        }

        /// <summary>
        /// The default filial of -1 is not above zero, so like 0 it returns rows of all branches.
        /// </summary>
        public static List<Integracao> RecuperaIntegracaoId(IdIntegracao integracao_, int filial = -1, bool apenasHabilitados = false)
        {
            return CarregaIntegracoes(integracao_, filial, apenasHabilitados);
        }

        /// <summary>
        /// Appends the optional filters in order: branch, then version, then enabled flag. With all
        /// defaults, only id_integracao is filtered, and the result is an empty list when nothing
        /// matches.
        /// </summary>
        public static List<Integracao> CarregaIntegracoes(IdIntegracao idIntegracao, int filial, bool apenasHabilitados = false, string versao = "")
        {
            var retorno = new List<Integracao>();
            var strSQL = new StringBuilder(
                "select habilitado, filial, nome_integracao, username, pwd, observacao, base_url, client_id, client_secret, token, id , versao ");
            strSQL.Append($"from integracao where id_integracao = {LinearMonitorCommons.EnumHelper.ToNumber(idIntegracao)}");

            if (filial > 0)
            {
                strSQL.Append($" and filial = {filial}");
            }

            if (!string.IsNullOrEmpty(versao))
            {
                // Backslashes and single quotes are doubled before quoting, so 1'0 is sent as
                // '1''0'.
                strSQL.Append(" and versao = '").Append(versao.Replace("\\", "\\\\").Replace("'", "''")).Append("'");
            }

            if (apenasHabilitados)
            {
                strSQL.Append(" and habilitado = 1");
            }

            using (var conexao = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
            using (var reader = DBHelper.RecuperaReader(strSQL.ToString(), conexao))
            {
                while (reader.Read())
                {
                    var novaIntegracao = new Integracao().FabricaPadrao();

                    var baseUrl = string.Empty;
                    if (!DBNull.Value.Equals(reader["base_url"]))
                    {
                        baseUrl = reader.GetString(reader.GetOrdinal("base_url"));
                    }
                    // BaseUrl always ends with a slash: "api" becomes "api/" and a NULL column
                    // becomes "/", so a loaded row never has an empty BaseUrl.
                    novaIntegracao.BaseUrl = baseUrl.EndsWith("/")
                        ? baseUrl
                        : baseUrl + "/";

                    if (!DBNull.Value.Equals(reader["id"]))
                        novaIntegracao.Id = reader.GetInt32(reader.GetOrdinal("id"));

                    // The column is read as a 16-bit integer, and any non-zero value means
                    // enabled.
                    if (!DBNull.Value.Equals(reader["habilitado"]))
                        novaIntegracao.Habilitado = Convert.ToBoolean(reader.GetInt16(reader.GetOrdinal("habilitado")));

                    if (!DBNull.Value.Equals(reader["nome_integracao"]))
                        novaIntegracao.NomeIntegracao = reader.GetString(reader.GetOrdinal("nome_integracao"));

                    if (!DBNull.Value.Equals(reader["filial"]))
                        novaIntegracao.Filial = reader.GetInt32(reader.GetOrdinal("filial"));

                    if (!DBNull.Value.Equals(reader["username"]))
                        novaIntegracao.Usuario = reader.GetString(reader.GetOrdinal("username"));

                    if (!DBNull.Value.Equals(reader["pwd"]))
                        novaIntegracao.Senha = reader.GetString(reader.GetOrdinal("pwd"));

                    if (!DBNull.Value.Equals(reader["observacao"]))
                        novaIntegracao.Observacao = reader.GetString(reader.GetOrdinal("observacao"));

                    if (!DBNull.Value.Equals(reader["client_id"]))
                        novaIntegracao.IdCliente = reader.GetString(reader.GetOrdinal("client_id"));

                    if (!DBNull.Value.Equals(reader["client_secret"]))
                        novaIntegracao.ClienteSecrect = reader.GetString(reader.GetOrdinal("client_secret"));

                    if (!DBNull.Value.Equals(reader["token"]))
                        novaIntegracao.Token = reader.GetString(reader.GetOrdinal("token"));

                    if (!DBNull.Value.Equals(reader["versao"]))
                        novaIntegracao.Versao = reader.GetString(reader.GetOrdinal("versao"));

                    novaIntegracao.AlimentaValoresCorrentes(reader);
                    retorno.Add(novaIntegracao);
                }
            }

            return retorno;
        }

        /// <summary>
        /// Joins the cached user and password with a colon and Base64-encodes the UTF-8 bytes, so
        /// user a with password b gives YTpi. If no row was loaded, both are null and concatenate
        /// as empty text, giving the encoding of ":", which is Og==.
        /// </summary>
        public static string TokenVipCommerce()
        {
            var chave = integracaoVipCommerce.Usuario + ":" + integracaoVipCommerce.Senha;
            var bytesChave = Encoding.UTF8.GetBytes(chave);
            return Convert.ToBase64String(bytesChave);
        }

        /// <summary>
        /// Queries on every call instead of using a cache. Returns null when no row exists,
        /// otherwise the slash-terminated URL.
        /// </summary>
        public static string RecuperaUrl(IdIntegracao idIntegracao)
        {
            var integracao = new Integracao(idIntegracao);
            return integracao.BaseUrl;
        }

        /// <summary>
        /// Returns the Observacao text of the cached instance, the same field that
        /// VipCommerceApiConfigurado requires to be non-empty.
        /// </summary>
        public static string DomainKey()
        {
            return integracaoVipCommerce.Observacao;
        }

        /// <summary>
        /// Habilitado is tested first, so an instance with no loaded row short-circuits to false
        /// before its null strings are compared with empty text.
        /// </summary>
        public static bool VipCommerceApiConfigurado()
        {
            var i = integracaoVipCommerce;
            return i.Habilitado &&
                   i.Usuario != "" &&
                   i.Senha != "" &&
                   i.BaseUrl != "" &&
                   i.Observacao != "";
        }

        /// <summary>
        /// Queries on every call; a filial of 0 or less accepts the first row of any branch.
        /// </summary>
        public static bool MercaFacilConfigurado(int filial)
        {
            var integracao = new Integracao(IdIntegracao.MercaFacil, filial);
            return integracao.Habilitado && integracao.Token != "";
        }

        public static bool ExisteIntegracaoLecupon()
        {
            var integracao = integracaoLecupon;
            return integracao.BaseUrl != "" &&
                   integracao.Token != "" &&
                   integracao.Habilitado;
        }

        /// <summary>
        /// Returns the shared cached instance itself rather than a copy, so a change one caller
        /// makes to it is seen by every later caller; the two methods below behave the same way.
        /// </summary>
        public static Integracao TokenSiteMercadoiFood()
        {
            return integracaoSiteMercadoiFood;
        }

        public static Integracao TokenScudra()
        {
            return integracaoScudra;
        }

        public static Integracao TokenEPromo()
        {
            return integracaoEPromo;
        }

        /// <summary>
        /// Returns null when no row matches, because the constructor then leaves Token unset.
        /// </summary>
        public static string TokenMercaFacil(int filial)
        {
            var integracao = new Integracao(IdIntegracao.MercaFacil, filial);
            return integracao.Token;
        }
    }
}
