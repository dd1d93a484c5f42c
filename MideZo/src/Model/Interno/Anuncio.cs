/*
 * Imports announcement records into the anuncios table, along with one anuncios_empresas row per
 * company and a compressed copy of the linked file in anuncio_arquivo. ImportarIoty drives the
 * import. It downloads the file first, then looks up any stored row by integration id and adopts
 * its Id and current values. If the file hash changed, it drops the old file row. It then deletes
 * or saves the announcement, and stores the new file last. Gravar must run before the company and
 * file rows are written, because both take anuncio_id from the Id that Salvar returns.
 * UltimaDataReferencia reports the newest stored updated_at.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.Serialization;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using EvneNex.DB;

namespace MideZo.Model.Interno
{
    public class Anuncio : BaseModel
    {
        /// <summary>
        /// Table name used both by the constructor and by the lookup query in RecuperaRegistro.
        /// </summary>
        private const string NomeTabelaAnuncio = "anuncios";

        [DataMember(Name = "id")]
        public long IdIntegracao { get; set; }

        [DataMember(Name = "title")]
        public string Titulo { get; set; }

        [DataMember(Name = "header")]
        public string Cabecalho { get; set; }

        [DataMember(Name = "body")]
        public string Corpo { get; set; }

        /// <summary>
        /// Not read from the incoming data: AnuncioArquivo.Baixar sets it from the downloaded file,
        /// and RecuperaRegistro sets it from hash_arquivo. ImportarIoty compares the two to decide
        /// whether the old file row is deleted.
        /// </summary>
        [IgnoreDataMember]
        public string Hash { get; set; }

        [DataMember(Name = "start_at")]
        public DateTime DataInicio { get; set; }

        [DataMember(Name = "end_at")]
        public DateTime DataFim { get; set; }

        [DataMember(Name = "announcement_file")]
        public string LinkArquivo { get; set; }

        [DataMember(Name = "updated_at")]
        public DateTime DataIntegracao { get; set; }

        /// <summary>
        /// Each entry becomes one AnuncioEmpresa row when Gravar runs, so an empty array leaves the
        /// announcement with no company rows.
        /// </summary>
        [DataMember(Name = "applicable_companies")]
        public string[] Empresas { get; set; }

        [DataMember(Name = "is_active")]
        public bool Ativo { get; set; }

        /// <summary>
        /// When true, ImportarIoty skips the download and deletes the announcement and its
        /// dependent rows instead of saving.
        /// </summary>
        [DataMember(Name = "was_destroyed")]
        public bool FoiRemovido { get; set; }

        /// <summary>
        /// Only filled when reading from the database; Gravar does not send this property but
        /// builds the column from an SQL expression.
        /// </summary>
        [IgnoreDataMember]
        public string HashIntegridade { get; set; }

        /// <summary>
        /// Created by the constructor with a back-reference to this announcement, so its methods
        /// can read LinkArquivo and Id and write Hash.
        /// </summary>
        internal AnuncioArquivo Arquivo { get; set; }

        internal List<AnuncioEmpresa> AnunciosEmpresas { get; set; }

        public Anuncio()
        {
            IdAutoIncrement = true;
            NomeCampoId = "id";
            NomeTabela = NomeTabelaAnuncio;

            Arquivo = new AnuncioArquivo {Anuncio = this};
        }

        /// <summary>
        /// Clears the file object's back-reference; any exception is handed to TrataErro.Excecao
        /// rather than escaping the finalizer.
        /// </summary>
        ~Anuncio()
        {
            try
            {
                Arquivo.Anuncio = null;
            }
            catch (Exception ex)
            {
                TrataErro.Excecao(ex);
            }
        }

        public void Gravar()
        {
            campos.Clear();
            campos.Add(new Campo {Nome = "titulo", Valor = Titulo, TipoDado = "String"});
            campos.Add(new Campo {Nome = "cabecalho", Valor = Cabecalho, TipoDado = "String"});
            campos.Add(new Campo {Nome = "corpo", Valor = Corpo, TipoDado = "String"});
            campos.Add(new Campo {Nome = "data_inicio", Valor = DataInicio, TipoDado = "DateTime"});
            campos.Add(new Campo {Nome = "data_fim", Valor = DataFim, TipoDado = "DateTime"});
            campos.Add(new Campo {Nome = "hash_arquivo", Valor = Hash, TipoDado = "String"});
            campos.Add(new Campo {Nome = "id_integracao", Valor = IdIntegracao, TipoDado = "Integer"});
            campos.Add(new Campo {Nome = "data_integracao", Valor = DataIntegracao, TipoDado = "DateTime"});
            campos.Add(new Campo {Nome = "ativo", Valor = Ativo, TipoDado = "Integer"});
            // Unlike the other fields, this value is SQL text tagged TipoDado "null". It hashes
            // the stored title, body, header, active flag, dates and file hash, and encrypts the
            // result with a key derived from a fixed string.
            campos.Add(
                new Campo
                {
                    Nome = "hash_integridade",
                    Valor =
                     "AES_ENCRYPT(SHA1(concat(titulo, corpo, cabecalho, ativo,data_inicio,data_fim,hash_arquivo)), UNHEX(SHA1('CHAVE_INTEGRIDADE_AQUI')))",
                    TipoDado = "null"
                });

            // Saves the row matched by id_integracao and keeps the returned database Id, which the
            // company rows and the file row use as anuncio_id.
            Id = Salvar(this, $"id_integracao={IdIntegracao}");

            // The company set is replaced as a whole. For example, with stored companies {A, C}
            // and incoming {A, B}, both old rows are deleted and rows for A and B are inserted.
            AnunciosEmpresas = AnuncioEmpresa.ConstruirApartirDeAnuncio(this);
            AnuncioEmpresa.ExcluirPorAnuncio(Id);

            foreach (var anuncioEmpresa in AnunciosEmpresas)
            {
                anuncioEmpresa.Gravar();
            }
        }

        public void Excluir()
        {
            // One multi-table delete removes the announcement, its file row and its company rows.
            // The left joins let it still remove the announcement when either dependent table has
            // no matching rows.
            var query =
                "delete a, ae, aa from anuncios a left join anuncio_arquivo aa on aa.anuncio_id = a.id left join anuncios_empresas ae on ae.anuncio_id = a.id " +
                $"WHERE a.id = {Id} ";
            ExecutaQuery(query);
        }

        public static void ImportarIoty(Anuncio anuncioNovo)
        {
            // Set only when a download happens, so the file row is written at the end only for
            // announcements that are kept and have a link.
            var criarNovoArquivo = false;
            // Verifica a existencia do arquivo
            if (!anuncioNovo.FoiRemovido && !string.IsNullOrEmpty(anuncioNovo.LinkArquivo))
            {
                // Baixa o arquivo pela url, recupera hash e grava arquivo comprimido na tabela anuncio_arquivo 
                criarNovoArquivo = true;
                // Runs before the lookup so that Hash already holds the new file's hash when it is
                // compared with the stored one.
                anuncioNovo.Arquivo.Baixar();
            }

            var anuncioAtual = RecuperaRegistro(anuncioNovo.IdIntegracao);
            if (anuncioAtual != null)
            {
                // Carries over the stored row's current values and database Id, so the incoming
                // object stands for the existing record in the save or delete below.
                anuncioNovo.camposCorrentes = anuncioAtual.camposCorrentes;
                anuncioNovo.Id = anuncioAtual.Id;
                // A hash mismatch removes the stored file row before a new one is written. If no
                // download happened, the incoming Hash is whatever was set before this call, and
                // an unequal value also removes the stored file.
                if (!anuncioNovo.FoiRemovido && !anuncioAtual.Hash.Equals(anuncioNovo.Hash)) // EXCLUIR ARQUIVO 
                {
                    anuncioNovo.Arquivo.Excluir();
                }
            }

            // A removed announcement with no stored row still reaches Excluir, using whatever Id
            // the object already holds.
            if (anuncioNovo.FoiRemovido)
            {
                anuncioNovo.Excluir();
            }
            else
            {
                anuncioNovo.Gravar();
            }

            // Must follow Gravar, because AnuncioArquivo.Gravar takes anuncio_id from the Id that
            // Salvar assigned.
            if (criarNovoArquivo)
            {
                anuncioNovo.Arquivo.Gravar();
            }
        }

        /// <summary>
        /// Returns null when no row has this integration id. titulo and the date and
        /// flag columns must not be NULL, or the reader throws. cabecalho, corpo, hash_arquivo and
        /// hash_integridade fall back to empty strings.
        /// </summary>
        public static Anuncio RecuperaRegistro(long idIntegracao)
        {
            const string query =
                "select id, id_integracao, titulo, cabecalho, corpo, data_inicio, data_fim, hash_arquivo,ativo,data_integracao, hash_integridade " +
                "from {0} where id_integracao = {1} limit 1";

            using (var databaseConnection = DBHelper.ConexaoBD())
            using (var reader = DBHelper.RecuperaReader(string.Format(query, NomeTabelaAnuncio, idIntegracao), databaseConnection))
            {
                if (!reader.Read())
                {
                    return null;
                }

                var anuncio = new Anuncio
                    {
                        Id = reader.GetInt64(reader.GetOrdinal("id")),
                        IdIntegracao = reader.GetInt64(reader.GetOrdinal("id_integracao")),
                        Titulo = reader.GetString(reader.GetOrdinal("titulo")),
                        DataInicio = reader.GetDateTime(reader.GetOrdinal("data_inicio")),
                        DataFim = reader.GetDateTime(reader.GetOrdinal("data_fim")),
                        Hash = reader.IsDBNull(reader.GetOrdinal("hash_arquivo")) ? string.Empty : reader.GetString(reader.GetOrdinal("hash_arquivo")),
                        DataIntegracao = reader.GetDateTime(reader.GetOrdinal("data_integracao")),
                        Ativo = reader.GetBoolean(reader.GetOrdinal("ativo"))
                    }
                    ;

                anuncio.Cabecalho = string.Empty;
                anuncio.Corpo = string.Empty;
                anuncio.HashIntegridade = string.Empty;

                if (!reader.IsDBNull(reader.GetOrdinal("cabecalho")))
                {
                    anuncio.Cabecalho = reader.GetString(reader.GetOrdinal("cabecalho"));
                }

                if (!reader.IsDBNull(reader.GetOrdinal("corpo")))
                {
                    anuncio.Corpo = reader.GetString(reader.GetOrdinal("corpo"));
                }

                if (!reader.IsDBNull(reader.GetOrdinal("hash_integridade")))
                {
                    anuncio.HashIntegridade = reader.GetString(reader.GetOrdinal("hash_integridade"));
                }

                // Records this row's values on the object; ImportarIoty later copies them onto the
                // incoming announcement.
                anuncio.AlimentaValoresCorrentes(reader);

                return anuncio;
            }
        }

        /// <summary>
        /// Returns the newest data_integracao in the table. It returns DateTime.MinValue when the
        /// table is empty, since max gives NULL, and also when the query fails; the error is logged
        /// and not rethrown.
        /// </summary>
        public static DateTime UltimaDataReferencia()
        {
            var ultimaDataReferencia = DateTime.MinValue;
            try
            {
                const string comando =
                    "select max(data_integracao) as data_referencia from anuncios  limit 1;";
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
                DBHelper.TrataErroLog(ex, System.Reflection.MethodInfo.GetCurrentMethod());
            }

            return ultimaDataReferencia;
        }
        #region Classes de apoio


        /// <summary>
        /// One row per company identifier (Cnpj) of an announcement, linked by anuncio_id.
        /// </summary>
        internal class AnuncioEmpresa : BaseModel
        {
            private const string NomeTabelaArquivo = "anuncios_empresas";
            public Anuncio Anuncio { get; set; }

            public string Cnpj { get; set; }

            public AnuncioEmpresa()
            {
                NomeTabela = NomeTabelaArquivo;
                IdAutoIncrement = true;
                NomeCampoId = "id";
            }

            ~AnuncioEmpresa()
            {
                Anuncio = null;
            }

            /// <summary>
            /// Reads Anuncio.Id, so the parent must already be saved. The integrity column is an
            /// SQL expression over anuncio_id and cnpj, built the same way as in the parent.
            /// </summary>
            public void Gravar()
            {
                campos.Clear();

                campos.Add(new Campo { Nome = "anuncio_id", Valor = Anuncio.Id, TipoDado = "Integer" });
                campos.Add(new Campo { Nome = "cnpj", Valor = Cnpj, TipoDado = "String" });
                campos.Add(
                    new Campo
                    {
                        Nome = "hash_integridade",
                        Valor =
                        "AES_ENCRYPT(SHA1(concat(anuncio_id,cnpj)), UNHEX(SHA1('CHAVE_INTEGRIDADE_AQUI')))",
                        TipoDado = "null"
                    });

                // New objects from ConstruirApartirDeAnuncio carry the Id that BaseModel gives
                // them by default, and this call returns the Id to keep.
                Id = Salvar(this, $"id={Id}");
            }

            /// <summary>
            /// Deletes every company row of the given announcement; Anuncio.Gravar calls it before
            /// inserting the current set.
            /// </summary>
            public static void ExcluirPorAnuncio(long id)
            {
                ExecutaQuery($"delete from {NomeTabelaArquivo} where anuncio_id = {id}");
            }

            /// <summary>
            /// Builds one unsaved object per entry of Empresas, each pointing back to the
            /// announcement. ToList runs the projection once, so the returned objects are the ones
            /// later saved.
            /// </summary>
            public static List<AnuncioEmpresa> ConstruirApartirDeAnuncio(Anuncio anuncio)
            {
                var retorno = anuncio.Empresas.Select(empresa => new AnuncioEmpresa()
                {
                    Anuncio =
                        anuncio,
                    Cnpj = empresa
                });

                return retorno.ToList();
            }
        }

        /// <summary>
        /// Holds the downloaded, compressed file of an announcement and stores it as a blob in
        /// anuncio_arquivo.
        /// </summary>
        internal class AnuncioArquivo : BaseModel
        {
            private const string NomeTabelaArquivo = "anuncio_arquivo";
            public Anuncio Anuncio { get; set; }

            public string Caminho { get; set; }

            public AnuncioArquivo()
            {
                IdAutoIncrement = true;
                NomeCampoId = "id";
                NomeTabela = NomeTabelaArquivo;
            }

            ~AnuncioArquivo()
            {
                Anuncio = null;
            }

            /// <summary>
            /// Downloads into a fresh random subfolder of the temp path, named after the last
            /// segment of the link. It compresses that into a new temp file at Caminho, sets the
            /// parent's Hash, and then deletes the subfolder. Caminho stays on disk until Gravar
            /// removes it.
            /// </summary>
            public void Baixar()
            {
                // Only a null link throws here; ImportarIoty already skips empty links before
                // calling.
                if (Anuncio.LinkArquivo == null)
                {
                    throw new ArgumentNullException("LinkArquivo");
                }

                var diretorioTemp = Path.GetTempPath() + "\\LinearMonitor\\" + Path.GetRandomFileName() + "\\";
                Directory.CreateDirectory(diretorioTemp);
                var caminhoDescompactado = diretorioTemp + Path.GetFileName(Anuncio.LinkArquivo);

                // Path.GetTempFileName creates an empty file, which the compression step then
                // fills.
                Caminho = Path.GetTempFileName();

                using (var client = new WebClient()) // WebClient class inherits IDisposable
                {
                    client.DownloadFile(new Uri(Anuncio.LinkArquivo), caminhoDescompactado);
                    Util.ComprimirArquivo(caminhoDescompactado, Caminho);

                    // The hash covers the compressed file, not the original download. It is the
                    // SHA-256 of the file hash joined with the hash of a fixed salt string.
                    Anuncio.Hash = Helper.RecuperaHashSHA256String(Helper.RecuperaHashSHA256Arquivo(Caminho) +
                                                                   Helper.RecuperaHashSHA256String("SALT_ARQUIVO_AQUI"));
                }

                Directory.Delete(diretorioTemp, true);
            }

            /// <summary>
            /// Must run after Baixar and after the parent has an Id. It saves the blob keyed by
            /// anuncio_id, loading it from the file at Caminho, and then deletes that temp file.
            /// </summary>
            public void Gravar()
            {
                var map = new EvneNex.Data.Map();
                map.Add("anuncio_id", Anuncio.Id, EvneNex.Data.Map.TipoDadoX.int_, EvneNex.Data.Map.TipoKeyX.isKey);
                map.Add("arquivo", Caminho, EvneNex.Data.Map.TipoDadoX.blobLoadFile_, EvneNex.Data.Map.TipoKeyX.isNormal);
                map.Salvar(NomeTabelaArquivo);

                Helper.DeleteFile(Caminho);
            }

            /// <summary>
            /// Deletes all file rows of this announcement; ImportarIoty calls it when the file hash
            /// has changed.
            /// </summary>
            public void Excluir()
            {
                ExecutaQuery($"delete from {NomeTabelaArquivo} where anuncio_id = {Anuncio.Id}");
            }
        }

        #endregion
    }
}
