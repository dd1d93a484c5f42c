/*
 * Looks up one user by code in the usuario table and returns the user's code, abbreviation and
 * name, or null when no row matches.
 */
using System;
using System.Data;
using EvneNex.DB;

namespace MideZo.Model
{
    public class Usuario
    {
        public int Codigo { get; set; }
        public string Nome { get; set; }
        public string Sigla { get; set; }

        /// <summary>
        /// Only the first row read is used. The catch rethrows without change, so errors reach the
        /// caller exactly as they were raised.
        /// </summary>
        public static Usuario LocalizarPorCodigo(int codigo)
        {
            try
            {
                var sql = $"select us_cod, us_sigla, us_nome from usuario where us_cod = {codigo}";
                using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                using (var reader = DBHelper.RecuperaReader(sql, conexao))
                {
                    if (!reader.Read())
                    {
                        return null;
                    }

                    return new Usuario
                    {
                        Codigo = reader.GetInt32(reader.GetOrdinal("us_cod")),
                        Sigla = reader.GetString(reader.GetOrdinal("us_sigla")),
                        Nome = reader.GetString(reader.GetOrdinal("us_nome")),
                    };
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
