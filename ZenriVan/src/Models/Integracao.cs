using System;
using ZenriVan.Enums;
using ZenriVan.Interfaces;
using System.Runtime.Serialization;
using ZenriVan.Exceptions;
using RenveLio.Logging;
using ZenriVan.DatabaseLoggers;
using System.Data;
using EvneNex.DB;

namespace ZenriVan.Models
{
    /// <summary>
    /// Classe para representar uma integração que pode possuir credenciais diferentes que serão dinamicamente carregadas com base nos parâmetros da integração
    /// </summary>
    /// <typeparam name="T">Tipo que implementa IIntegracaoCredentials, que define as credenciais que serão carregadas com base nos parâmetros da integração</typeparam>
    public class Integracao<T> : IIntegracaoWithCredentials<T>
        where T : IIntegracaoCredentials, new()
    {
        /// <summary>
        /// Construtor padrão da integração.
        /// </summary>
        public Integracao() { }

        /// <summary>
        /// Método construtor da integração que recebe o tipo da integração, filial e versão, que serão utilizados para carregar os dados da integração do banco de dados.
        /// </summary>
        /// <param name="integracao">O tipo da integração que será utilizada.</param>
        /// <param name="filial">Filial onde a integração está localizada.</param>
        /// <param name="versao">Versão da integração, onde pode haver integrações com nomes parecidos, então a versão é utilizada para pegar a versão correta.</param>
        [Obsolete("Método obsoleto, utilize IIntegracaoRepository.CarregarIntegracao() ao invés deste.")]
        public Integracao(TipoIntegracao integracao, int filial, string versao = "")
        {
            // The enum is turned into the name that RecarregarDados matches against
            // nome_integracao.
            _nomeIntegracao = integracao.ToNomeIntegracao();
            _versao = versao;

            this._filial = filial;
            // Loads from the database inside the constructor. The instance either returns with
            // BaseUrl and Credentials filled, or the constructor throws.
            RecarregarDados();
        }

        /// <summary>
        /// Nome da intagração.
        /// </summary>
        private readonly string _nomeIntegracao;

        /// <summary>
        /// Versão da integração.
        /// </summary>
        private readonly string _versao;

        /// <summary>
        /// Filial onde a integração está localizada.
        /// </summary>
        private readonly int _filial;

        /// <summary>
        /// URL base das requisições.
        /// </summary>
        [DataMember(Name = "base_url")]
        public string BaseUrl { get; set; }

        /// <summary>
        /// Nome da integração que será usada para buscar as credenciais na tabela do banco de dados.
        /// </summary>
        /// <remarks>
        /// Essa propriedade não deve ser setada, ela é utilizada internamente para fazer as requisições.
        /// </remarks>
        [DataMember(Name = "nome")]
        public string Nome { get; internal set; }

        /// <summary>
        /// Define se a integração está disponível para transmissão.
        /// </summary>
        /// <remarks>
        /// Caso essa propriedade seja false, a integração se comportará como se estivesse desativada.
        /// </remarks>
        [DataMember(Name ="habilitado")]
        public bool Habilitado { get; set; }

        /// <summary>
        /// Getter only and created once per instance, so loading fills this same object in place
        /// through Preencher rather than replacing it.
        /// </summary>
        [DataMember(Name = "credentials")]
        public T Credentials { get; } = new T();

        /// <summary>
        /// Método utilizado para carregar os dados da integração no banco de dados.
        /// </summary>
        /// <remarks>
        /// Esse método garante que os dados da integração sejam carregados dinamicamente.
        /// </remarks>
        [Obsolete("Método obsoleto, utilize IIntegracaoRepository.CarregarIntegracao() ao invés deste.")]
        private void RecarregarDados()
        {
            try
            {
                string versions = "";
                // The version filter is added only when a version is given. Without one, any row
                // matching name and branch can be picked.
                if (!string.IsNullOrEmpty(_versao))
                {
                    versions = " and versao = @versao";
                }

                // {1} inserts the optional version filter built above. limit 1 means the read loop
                // sees at most one row even when several rows share name, branch and version.
                string selectIntegracoes = string.Format("select * from integracao where nome_integracao = @nome and FILIAL = {0} {1} limit 1", _filial, versions);
                using (IDbConnection conn = DBHelper.ConexaoBD(BancoConexao.local))
                using (IDbCommand cmd = conn.CreateCommand())
                {
                    cmd.CommandText = selectIntegracoes;
                    AdicionarParametro(cmd, "@nome", _nomeIntegracao);
                    if (!string.IsNullOrEmpty(_versao))
                        AdicionarParametro(cmd, "@versao", _versao);

                    // Open is called only when needed, because calling Open on a connection that
                    // is already open throws.
                    if (conn.State != ConnectionState.Open)
                        conn.Open();

                    using (IDataReader dr = cmd.ExecuteReader())
                    {
                        while (dr.Read())
                        {
                            string baseUrl = dr["base_url"].ToString().Trim();

                            // Keeps exactly one trailing slash so relative paths can be appended
                            // directly, e.g. "host/api" becomes "host/api/".
                            BaseUrl = baseUrl.EndsWith("/") ? baseUrl : string.Format("{0}/", baseUrl);

                            // Each credentials type reads only its own columns from this same row.
                            Credentials.Preencher(dr);
                        }

                        // No matching row and a row with a blank base_url both leave BaseUrl
                        // empty. Both cases are reported as an integration that is not registered.
                        if (string.IsNullOrWhiteSpace(BaseUrl))
                            throw new IntegracaoNaoCadastradaException(_nomeIntegracao);
                    }
                }
            }
            catch (BusinessException)
            {
                // Business exceptions pass through without logging. Only unexpected errors are
                // logged below before being rethrown.
                throw;
            }
            catch (Exception ex)
            {
                Logger<ZenriVanDatabaseLogger>.LogError(ex, "Erro inesperado ao recarregar dados da integracao " + _nomeIntegracao);

                throw;
            }
        }

        /// <summary>
        /// Adiciona um parâmetro ao comando informado.
        /// </summary>
        private static void AdicionarParametro(IDbCommand cmd, string nome, object valor)
        {
            IDbDataParameter parametro = cmd.CreateParameter();
            parametro.ParameterName = nome;
            // Null becomes DBNull.Value, because ADO.NET sends SQL NULL only for DBNull, not for a
            // null Value.
            parametro.Value = valor ?? (object)DBNull.Value;
            cmd.Parameters.Add(parametro);
        }
    }
}
