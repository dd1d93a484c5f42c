/*
 * Stores one panel file as a blob in a table meant to hold a single row, and reads back its
 * SHA-256 hash. Gravar either keeps row id 1 or truncates the table, reads the whole file, hashes
 * it and saves name, hash and bytes through an EvneNex map keyed on id. RecuperaHash returns the
 * stored hash so callers can compare it with a file on disk. The path helpers build the expected
 * zip location under the application root.
 */
using System;
using System.Data;
using System.IO;
using EvneNex.Data;
using MideZo.Core.Model;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using CommandBehavior = System.Data.CommandBehavior;

namespace MideZo.Core.Model
{
    public class ArquivoPainelWSLinear : BaseModel
    {
        public string NomeArquivo { get; set; }
        public string Arquivo { get; set; }
        public string HashArquivo { get; set; }

        public ArquivoPainelWSLinear()
        {
            NomeTabela = "arquivos_painel_wslinear";
            NomeCampoId = "id";
        }

        /// <summary>
        /// The argument is the path of the file itself: it is opened for reading, its name comes
        /// from GetFileName and its hash is computed from it.
        /// </summary>
        public bool Gravar(string diretorioOrigemPainelWsLinear)
        {
            try
            {
                using (IDbConnection conn = EvneNex.DB.DBHelper.ConexaoBD())
                {
                    var count = (int)EvneNex.DB.DBHelper.RecuperaQuantidadeRegistroTabela(NomeTabela, conn);

                    int id = 0;
                    bool manterRegistro = false;
                    // The existing row is kept only when the table holds one row and that row's id
                    // is 1. For example, one row with id 1 keeps id 1 for the save, while two
                    // rows, or one row with id 7, lead to truncation and a save with id 0.
                    if (!count.Equals(0) && count <= 1)
                    {
                        var strId = Convert.ToString(EvneNex.DB.DBHelper.LerNome(NomeTabela, "id > 0", "id", "N", "", "", conn));
                        id = Convert.ToInt32(strId);
                        manterRegistro = id.Equals(1);
                    }

                    if (!manterRegistro)
                    {
                        // After truncation no row with the old id remains, so id goes back to 0
                        // before saving.
                        id = 0;
                        //Limpa a tabela
                        EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("truncate table " + NomeTabela + " ", false, conn);
                    }

                    //Atualiza
                    byte[] blobAttachment;
                    using (var fs = new FileStream(diretorioOrigemPainelWsLinear, FileMode.Open, FileAccess.Read))
                    {
                        using (var br = new BinaryReader(fs))
                        {
                            // The whole file is read into memory; the cast to int limits it to
                            // files of at most int.MaxValue bytes.
                            blobAttachment = br.ReadBytes((int)fs.Length);
                        }
                    }

                    NomeArquivo = Path.GetFileName(diretorioOrigemPainelWsLinear);
                    HashArquivo = LinearMonitorCommons.Helper.RecuperaHashSHA256Arquivo(diretorioOrigemPainelWsLinear);
                    var map = new EvneNex.Data.Map();
                    map.Add("id", id, Map.TipoDadoX.int_, Map.TipoKeyX.isKey);
                    map.Add("nome_arquivo", NomeArquivo, Map.TipoDadoX.string_, Map.TipoKeyX.isNormal);
                    map.Add("hash_arquivo", HashArquivo, Map.TipoDadoX.string_, Map.TipoKeyX.isNormal);
                    map.Add("arquivo", blobAttachment, Map.TipoDadoX.blobArrayBytes_, Map.TipoKeyX.isNormal);

                    // The result is the success flag of the map save; file and database errors are
                    // not turned into false but reach the caller.
                    return map.Salvar(NomeTabela, null, null, null).ExecutadocomExito;
                }
            }
            catch
            {
                throw;
            }
        }

        public static string RecuperaHash()
        {
            try
            {
                // Gravar truncates the table unless it already holds just row 1, so this query
                // normally finds the hash of the last saved file.
                var strQuery = $"select hash_arquivo from {new ArquivoPainelWSLinear().NomeTabela} limit 1";
                using (IDbConnection conn = EvneNex.DB.DBHelper.ConexaoBD())
                {
                    using (IDataReader reader = EvneNex.DB.DBHelper.RecuperaReader(strQuery, conn, -1, CommandBehavior.Default))
                    {
                        if (reader.Read())
                        {
                            return reader.GetString(0);
                        }

                        // An empty table yields an empty string rather than null.
                        return "";
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static string RecuperaDiretorioPastaPainelWsLinear()
        {
            try
            {
                return Helper.RecuperaDiretorioRaizApp();
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static string RecuperaDiretorioArquivoPainelWSLinear()
        {
            try
            {
                // For an application root of C:\App this gives C:\App\painelwslinear.zip.
                return Path.Combine(RecuperaDiretorioPastaPainelWsLinear(), "painelwslinear.zip");
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
