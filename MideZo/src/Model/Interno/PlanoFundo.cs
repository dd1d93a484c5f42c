/*
 * Synchronizes background files received from an integration into planos_de_fundo, with the file
 * bytes kept in plano_de_fundo_arquivo. ImportarIoty drives the flow: PlanoFundoArquivo.Baixar
 * downloads the file to a temporary folder and sets the plan's Hash, and RecuperaRegistro finds
 * any stored plan by IdIntegracao. The plan row is then deleted or saved, and the file row is
 * written last. PlanoFundo and its nested PlanoFundoArquivo point at each other, and the file row
 * uses the plan's database Id, so the plan must be saved before its file. UltimaDataReferencia
 * gives the newest stored data_integracao.
 */
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
using System.Data;
using System.IO;
using System.Net;
using System.Reflection;
using System.Runtime.Serialization;
using EvneNex;
using EvneNex.Data;
using EvneNex.DB;
using EvneNex.Interface;
using static EvneNex.Repositorio;
using static EvneNex.Data.Map;

namespace MideZo.Model.Interno
{
    public class PlanoFundo : BaseModel
    {
        #region Constantes

        public const string NOME_TABELA = "planos_de_fundo";

        #endregion Constantes

        #region Propriedades

        /// <summary>
        /// DataMember names match the incoming integration payload; members marked IgnoreDataMember
        /// are filled only locally.
        /// </summary>
        [DataMember(Name = "id")]
        public long IdIntegracao { get; set; }

        [DataMember(Name = "background_file")]
        public string LinkArquivo { get; set; }

        [DataMember(Name = "is_active")]
        public bool Ativo { get; set; }

        [DataMember(Name = "start_at")]
        public DateTime DataInicio { get; set; }

        [DataMember(Name = "end_at")]
        public DateTime DataFim { get; set; }

        [DataMember(Name = "updated_at")]
        public DateTime DataIntegracao { get; set; }

        [DataMember(Name = "solution_id")]
        public int CodigoSolucao { get; set; }

        [DataMember(Name = "was_destroyed")]
        public bool FoiRemovido { get; set; }

        /// <summary>
        /// Set only by RecuperaRegistro from the stored column; Gravar lets the database compute
        /// hash_integridade.
        /// </summary>
        [IgnoreDataMember]
        public string HashIntegridade { get; set; }

        /// <summary>
        /// SHA-256 based fingerprint of the downloaded file, set by Baixar; ImportarIoty compares
        /// it with the stored hash_arquivo to decide whether the file changed.
        /// </summary>
        [IgnoreDataMember]
        public string Hash { get; set; }
        internal PlanoFundoArquivo Arquivo { get; set; }

        #endregion Propriedades

        public PlanoFundo()
        {
            IdAutoIncrement = true;
            NomeCampoId = "id";
            NomeTabela = NOME_TABELA;

            // Each plan owns one PlanoFundoArquivo that links back to it, so the helper can read
            // LinkArquivo and Id and write Hash.
            Arquivo = new PlanoFundoArquivo()
            {
                PlanoFundo = this
            };
        }

        /// <summary>
        /// Clears the helper's back reference; any error is passed to TrataErro.Excecao instead of
        /// escaping the finalizer.
        /// </summary>
        ~PlanoFundo()
        {
            try
            {
                Arquivo.PlanoFundo = null;
            }
            catch (Exception ex)
            {
                TrataErro.Excecao(ex);
            }

        }

        public void Gravar()
        {
            campos.Clear();
            campos.Add(new LinearMonitorCommons.Model.Campo() { Nome = "id_integracao", Valor = IdIntegracao, TipoDado = "Integer" });
            campos.Add(new LinearMonitorCommons.Model.Campo() { Nome = "ativo", Valor = Ativo, TipoDado = "Integer" });
            campos.Add(new LinearMonitorCommons.Model.Campo() { Nome = "codigo_solucao", Valor = CodigoSolucao, TipoDado = "Integer" });

            // DateTime.MinValue stands for an absent date: it is written as SQL null, and
            // RecuperaRegistro turns a stored null back into MinValue.
            if (DataInicio != DateTime.MinValue)
            {
                campos.Add(new LinearMonitorCommons.Model.Campo() { Nome = "data_inicio", Valor = DataInicio, TipoDado = "DateTime" });
            }
            else
            {
                campos.Add(new LinearMonitorCommons.Model.Campo() { Nome = "data_inicio", Valor = "null", TipoDado = "null" });
            }

            if (DataFim != DateTime.MinValue)
            {
                campos.Add(new LinearMonitorCommons.Model.Campo() { Nome = "data_fim", Valor = DataFim, TipoDado = "DateTime" });
            }
            else
            {
                campos.Add(new LinearMonitorCommons.Model.Campo() { Nome = "data_fim", Valor = "null", TipoDado = "null" });
            }

            campos.Add(new LinearMonitorCommons.Model.Campo() { Nome = "data_integracao", Valor = DataIntegracao, TipoDado = "DateTime" });
            campos.Add(new LinearMonitorCommons.Model.Campo() { Nome = "hash_arquivo", Valor = Hash, TipoDado = "String" });
            // Computed in the database from the columns being written, with the same TipoDado null
            // used for the literal nulls above; IFNULL turns null dates into empty strings so the
            // concatenation does not become null.
            campos.Add(new LinearMonitorCommons.Model.Campo() { Nome = "hash_integridade", Valor = "AES_ENCRYPT(SHA1(concat(id_integracao,ativo,IFNULL(data_inicio,''),IFNULL(data_fim,''),hash_arquivo)), UNHEX(SHA1('<INTEGRITY_KEY>')))", TipoDado = "null" });

            // Salvar filters on id_integracao, and its result becomes Id, which
            // PlanoFundoArquivo.Gravar later stores as plano_fundo_id.
            Id = Salvar(this, string.Format("id_integracao={0}", IdIntegracao));
        }

        public void Excluir()
        {
            // The left join removes the plan row even when it has no file row, and deletes both in
            // one statement keyed by the local Id, not IdIntegracao.
            ExecutaQuery("delete p, pa from planos_de_fundo p left join plano_de_fundo_arquivo pa on pa.plano_fundo_id = p.id " +
                $"WHERE p.id = {Id} ");
        }

        public static void ImportarIoty(PlanoFundo planoFundoNovo)
        {
            bool baixado = false;

            // A removed plan or one without a link downloads nothing, so baixado stays false and
            // no file row is written at the end.
            if ((!planoFundoNovo.FoiRemovido) && (!string.IsNullOrEmpty(planoFundoNovo.LinkArquivo)))
            {
                baixado = true;
                planoFundoNovo.Arquivo.Baixar();
            }

            var planoFundoAntigo = RecuperaRegistro(planoFundoNovo.IdIntegracao);

            bool podeGravarArquivo = true;

            if (planoFundoAntigo != null)
            {
                planoFundoNovo.camposCorrentes = planoFundoAntigo.camposCorrentes;
                // Taking the stored Id makes Excluir, Arquivo.Excluir and the later file row
                // target the existing plan.
                planoFundoNovo.Id = planoFundoAntigo.Id;
                // Without a link, Hash stays null and counts as changed: the stored file is
                // deleted and none is written. A null stored Hash equals only a null new Hash.
                if ((!planoFundoNovo.FoiRemovido) && (!string.Equals(planoFundoAntigo.Hash, planoFundoNovo.Hash)))
                {
                    planoFundoNovo.Arquivo.Excluir();
                }
                else
                {
                    // Reached for a removed plan or an unchanged hash; in both cases no file row
                    // is written again.
                    podeGravarArquivo = false;
                }
            }

            if (planoFundoNovo.FoiRemovido)
            {
                planoFundoNovo.Excluir();
            }
            else
            {
                planoFundoNovo.Gravar();
            }

            // Runs after Gravar so PlanoFundo.Id is already set for plano_fundo_id. Example: a new
            // plan with a link is downloaded, finds no stored row, is saved and gets its file row;
            // the same plan re-sent with an identical file only updates the plan row.
            if (baixado && podeGravarArquivo)
            {
                planoFundoNovo.Arquivo.Gravar();
            }

        }

        /// <summary>
        /// Requires non-null ativo and data_integracao. NULL hash_arquivo stays null and NULL
        /// dates stay at DateTime.MinValue. CodigoSolucao is not read back.
        /// </summary>
        public static PlanoFundo RecuperaRegistro(long idIntegracao)
        {
            using (var con = DBHelper.ConexaoBD(BancoConexao.velrivel))
            using (var reader = DBHelper.RecuperaReader(string.Format("select id, id_integracao,  data_inicio, data_fim, hash_arquivo, ativo, data_integracao, hash_integridade " +
                "from {0} where id_integracao = {1} limit 1", NOME_TABELA, idIntegracao), con))
            {
                if (reader.Read())
                {
                    PlanoFundo plano = new PlanoFundo
                    {
                        Id = reader.GetInt64(reader.GetOrdinal("id")),
                        IdIntegracao = reader.GetInt64(reader.GetOrdinal("id_integracao")),
                        Hash = reader.IsDBNull(reader.GetOrdinal("hash_arquivo")) ? null : reader.GetString(reader.GetOrdinal("hash_arquivo")),
                        Ativo = reader.GetBoolean(reader.GetOrdinal("ativo")),
                        DataIntegracao = reader.GetDateTime(reader.GetOrdinal("data_integracao"))
                   };

                    if (!reader.IsDBNull(reader.GetOrdinal("hash_integridade")))
                    {
                        plano.HashIntegridade = reader.GetString(reader.GetOrdinal("hash_integridade"));
                    }

                    if (!reader.IsDBNull(reader.GetOrdinal("data_inicio")))
                    {
                        plano.DataInicio = reader.GetDateTime(reader.GetOrdinal("data_inicio"));
                    }

                    if (!reader.IsDBNull(reader.GetOrdinal("data_fim")))
                    {
                        plano.DataFim = reader.GetDateTime(reader.GetOrdinal("data_fim"));
                    }

                    // ImportarIoty copies the returned camposCorrentes onto the incoming plan
                    // before saving it.
                    plano.AlimentaValoresCorrentes(reader);
                    return plano;
                }
            }

            return null;
        }

        /// <summary>
        /// Returns DateTime.MinValue when the table is empty, because max gives null, or when the
        /// query fails; failures are logged, not thrown.
        /// </summary>
        public static DateTime UltimaDataReferencia()
        {
            DateTime dataUltimaAlteracao = DateTime.MinValue;

            try
            {
                string query = "select max(data_integracao) as data_referencia from planos_de_fundo  limit 1;";

                using (var con = DBHelper.ConexaoBD(BancoConexao.velrivel))
                using (var reader = DBHelper.RecuperaReader(query, con))
                {
                    if (reader.Read() && !reader.IsDBNull(reader.GetOrdinal("data_referencia")))
                    {
                        dataUltimaAlteracao = reader.GetDateTime(reader.GetOrdinal("data_referencia"));
                    }
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod(), null);
            }

            return dataUltimaAlteracao;
        }

        internal class PlanoFundoArquivo : BaseModel
        {
            /// <summary>
            /// Resolved from ServiceInjector at construction and used only by Gravar to insert the
            /// file bytes.
            /// </summary>
            readonly IMapController _mapController;
            private const string NomeTabelaArquivo = "plano_de_fundo_arquivo";

            #region Propriedades

            public PlanoFundo PlanoFundo { get; set; }

            public string Caminho { get; set; }

            #endregion Propriedades

            public PlanoFundoArquivo()
            {
                _mapController = ServiceInjector.RecuperaServico<EvneNex.Interface.IMapController>();
                IdAutoIncrement = true;
                NomeCampoId = "id";
                NomeTabela = NomeTabelaArquivo;
            }

            ~PlanoFundoArquivo()
            {
                this.PlanoFundo = null;
            }

            public void Baixar()
            {
                // Only null is rejected here; ImportarIoty also skips empty links before calling.
                if (this.PlanoFundo.LinkArquivo == null)
                {
                    throw new ArgumentNullException("LinkArquivo");
                }

                // A fresh random subfolder per download keeps same-named files from different
                // plans apart.
                var planoPath = Path.Combine(Path.GetTempPath(), "LinearMonitor", Path.GetRandomFileName()) + Path.DirectorySeparatorChar;

                Directory.CreateDirectory(planoPath);

                // Example: a link whose last segment is fundo.png gives a Caminho of
                // <temp>/LinearMonitor/<random>/fundo.png.
                Caminho = planoPath + Path.GetFileName(this.PlanoFundo.LinkArquivo);
                using (var client = new WebClient())
                {
                    client.DownloadFile(new Uri(this.PlanoFundo.LinkArquivo), Caminho);

                    // Hash is SHA-256 over the uppercase file hash joined with the uppercase hash
                    // of a fixed salt, then uppercased, so identical files give identical Hash
                    // values across imports.
                    this.PlanoFundo.Hash = Helper.RecuperaHashSHA256String(Helper.RecuperaHashSHA256Arquivo(Caminho).ToUpper() + Helper.RecuperaHashSHA256String("<HASH_SALT>").ToUpper()).ToUpper();

                }
            }

            /// <summary>
            /// Requires PlanoFundo.Id to be set by PlanoFundo.Gravar first; id is sent as 0 with
            /// the auto-increment key, and arquivo is loaded from the file at Caminho.
            /// </summary>
            public void Gravar()
            {
                _mapController.Clear();
                _mapController.Add("id", 0, TipoDadoX.int_, TipoKeyX.isAutoIncrement);
                _mapController.Add("plano_fundo_id", this.PlanoFundo.Id, TipoDadoX.int_, TipoKeyX.isNormal);
                _mapController.Add("arquivo", Caminho, TipoDadoX.blobLoadFile_, TipoKeyX.isNormal);

                _mapController.Salvar(NomeTabelaArquivo, null, null, null);

                // The temporary copy is removed once its bytes have been saved to the table.
                Helper.DeleteFile(Caminho);
            }

            public void Excluir()
            {
                // Removes every file row of the plan; ImportarIoty calls this when the hash
                // changed, before a new file row is written.
                ExecutaQuery(string.Format("delete from {0} where plano_fundo_id = {1}", NomeTabelaArquivo, this.PlanoFundo.Id));
            }
        }
    }
}
