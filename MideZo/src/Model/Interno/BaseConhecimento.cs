/*
 * Imports knowledge-base entries into the base_conhecimento table, each with a solution menu and
 * solution nested in the incoming data. ImportarIoty finds any stored row with the same
 * integration id and adopts its Id and current values, then either saves or deletes the entry.
 * Gravar saves the row first and then recomputes hash_integridade with a separate update over the
 * saved columns. UltimaDataReferencia reports the newest stored modification date.
 */
using System;
using System.Data;
using System.Reflection;
using System.Runtime.Serialization;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using EvneNex;
using EvneNex.DB;

namespace MideZo.Model.Interno
{
    [DataContract]
    public class BaseConhecimento : BaseModel
    {
        private const string NOME_TABELA = "base_conhecimento";

        [DataMember(Name = "id")]
        public long IdIntegracao { get; set; }

        [DataMember(Name = "summary")]
        public string Titulo { get; set; }

        [DataMember(Name = "url")]
        public string Link { get; set; }

        [DataMember(Name = "description")]
        public string Descricao { get; set; }

        /// <summary>
        /// Gravar reads Menu.Id and Menu.Solucao.Id, so both the menu and its solution must be set
        /// before saving.
        /// </summary>
        [DataMember(Name = "solution_menu")]
        internal MenuSolucao Menu { get; set; }

        [DataMember(Name = "updated_at")]
        public DateTime DataModificacao { get; set; }

        [DataMember(Name = "is_active")]
        public bool Ativo { get; set; }

        [DataMember(Name = "was_destroyed")]
        public bool FoiRemovido { get; set; }

        /// <summary>
        /// Filled from the database on lookup. Gravar writes it back unchanged and AtualizarHash
        /// then overwrites the column with a fresh value.
        /// </summary>
        [IgnoreDataMember]
        public string HashIntegridade { get; set; }

        #region Construtores
        public BaseConhecimento()
        {
            NomeCampoId = "id";
            NomeTabela = NOME_TABELA;
            IdAutoIncrement = true;
        }


        #endregion

        #region Metodos

        public void Gravar()
        {
            campos.Clear();
            campos.Add(new Campo { Nome = "id_integracao", Valor = IdIntegracao, TipoDado = "Integer" });
            campos.Add(new Campo { Nome = "titulo", Valor = Titulo, TipoDado = "String" });
            campos.Add(new Campo { Nome = "descricao", Valor = Descricao, TipoDado = "String" });
            campos.Add(new Campo { Nome = "data_modificacao", Valor = DataModificacao, TipoDado = "DateTime" });
            campos.Add(new Campo { Nome = "url", Valor = Link, TipoDado = "String" });
            campos.Add(new Campo { Nome = "ativo", Valor = Ativo, TipoDado = "Integer" });
            campos.Add(new Campo { Nome = "menu_id", Valor = Menu.Id, TipoDado = "Integer" });
            campos.Add(new Campo { Nome = "solucao_id", Valor = Menu.Solucao.Id, TipoDado = "Integer" });
            campos.Add(new Campo { Nome = "hash_integridade", Valor = HashIntegridade, TipoDado = "String" });


            // Updates the row matching the current Id. When ImportarIoty found a stored entry,
            // that Id is the existing row's.
            Id = Salvar(this, $"id={Id}");

            // Runs after Salvar so the update has the row's Id and hashes the values just written.
            AtualizarHash();
        }

        /// <summary>
        /// Returns the success flag reported by ExecutaQuery.
        /// </summary>
        public bool Excluir()
        {
            return ExecutaQuery($"delete from {NOME_TABELA} where id = {Id}");
        }

        /// <summary>
        /// An entry flagged as removed is deleted through Excluir. If no stored row was found, the
        /// object keeps the Id it already had.
        /// </summary>
        public static void ImportarIoty(BaseConhecimento novaBaseConhecimento)
        {
            var atual = RecuperaPorIdIntegracao(novaBaseConhecimento.IdIntegracao);

            if (atual != null)
            {
                novaBaseConhecimento.Id = atual.Id;
                novaBaseConhecimento.camposCorrentes = atual.camposCorrentes;
            }

            if (!novaBaseConhecimento.FoiRemovido)
            {
                novaBaseConhecimento.Gravar();
            }
            else
            {
                novaBaseConhecimento.Excluir();
            }
        }

        /// <summary>
        /// The query has no limit, and only the first row read is used. It returns null when no row
        /// matches. descricao, titulo and url are read without NULL checks, unlike
        /// hash_integridade.
        /// </summary>
        public static BaseConhecimento RecuperaPorIdIntegracao(long idIntegracao)
        {
            const string consulta =
                "select id, id_integracao, descricao, data_modificacao, titulo, url,ativo, menu_id, solucao_id, hash_integridade from {0} where id_integracao = {1}";

            using (var databaseConnection = DBHelper.ConexaoBD())
            using (var reader = DBHelper.RecuperaReader(
                string.Format(consulta, NOME_TABELA, idIntegracao), databaseConnection))
            {
                if (!reader.Read())
                {
                    return null;
                }

                var bc = new BaseConhecimento()
                {
                    Id = reader.GetInt64(reader.GetOrdinal("id")),
                    IdIntegracao = reader.GetInt64(reader.GetOrdinal("id_integracao")),
                    Descricao = reader.GetString(reader.GetOrdinal("descricao")),
                    DataModificacao = reader.GetDateTime(reader.GetOrdinal("data_modificacao")),
                    Titulo = reader.GetString(reader.GetOrdinal("titulo")),
                    Link = reader.GetString(reader.GetOrdinal("url")),
                    Ativo = reader.GetBoolean(reader.GetOrdinal("ativo")),
                    Menu = new MenuSolucao()
                    {
                        Id = reader.GetInt64(reader.GetOrdinal("menu_id")),
                        Solucao = new Solucao()
                        {
                            Id = reader.GetInt64(reader.GetOrdinal("solucao_id"))
                        }
                    }
                };

                if (!reader.IsDBNull(reader.GetOrdinal("hash_integridade")))
                {
                    bc.HashIntegridade = reader.GetString(reader.GetOrdinal("hash_integridade"));
                }
                // Records the row's values on the object; ImportarIoty copies them onto the
                // incoming entry.
                bc.AlimentaValoresCorrentes(reader);

                return bc;
            }
        }

        /// <summary>
        /// Returns the newest data_modificacao. It returns DateTime.MinValue when the table is
        /// empty or the query fails; errors are logged and not rethrown.
        /// </summary>
        public static DateTime UltimaDataReferencia()
        {
            var ultimaDataReferencia = DateTime.MinValue;
            try
            {
                const string comando =
                    "select max(data_modificacao) as data_referencia from base_conhecimento  limit 1;";
                using (var databaseConnection = DBHelper.ConexaoBD())
                using (var reader = DBHelper.RecuperaReader(comando, databaseConnection))
                {
                    if (reader.Read() && !reader.IsDBNull(reader.GetOrdinal("data_referencia")))
                    {
                        ultimaDataReferencia = reader.GetDateTime(reader.GetOrdinal("data_referencia"));
                    }
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
            }

            return ultimaDataReferencia;
        }

        #endregion

        /// <summary>
        /// Hashes id_integracao, titulo, descricao, url, ativo and menu_id, then encrypts the
        /// result with a key derived from a fixed string. data_modificacao and solucao_id are not
        /// part of the hash.
        /// </summary>
        private void AtualizarHash()
        {
            ExecutaQuery(
                $"update {NOME_TABELA} SET hash_integridade = AES_ENCRYPT(SHA1(concat(id_integracao   , titulo, descricao, url, ativo,menu_id)), UNHEX(SHA1('CHAVE_INTEGRIDADE_AQUI'))) where id = {Id};");
        }

        #region Classes Auxiliares

        /// <summary>
        /// Nested data-contract types for the incoming menu and solution. Only their Id values are
        /// stored, as menu_id and solucao_id.
        /// </summary>
        [DataContract(Name = "solution_menu")]
        internal class MenuSolucao
        {
            [DataMember(Name = "id")]
            public long Id { get; set; }

            [DataMember(Name = "form_identifier")]
            public string IdentificadorFormulario { get; set; }

            [DataMember(Name = "solution")]
            public Solucao Solucao { get; set; }
        }

        [DataContract(Name = "solution")]
        internal class Solucao
        {
            [DataMember(Name = "id")]
            public long Id { get; set; }

            [DataMember(Name = "name")]
            public string Nome { get; set; }
        }

        #endregion

    }
}
