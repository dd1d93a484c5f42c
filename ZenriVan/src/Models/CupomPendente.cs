using System;
using System.Data;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZenriVan.Models
{
    /// <summary>
    /// Classe para cupons pendentes de envio
    /// </summary>
    public class CupomPendente : BaseCupom
    {
        /// <summary>
        /// Identificador na tabela
        /// </summary>
        public Int32 Id { get; set; }


        /// <summary>
        /// Corpo do request de envio do cupom
        /// </summary>
        [Column("json_envio", TypeName = "MEDIUMTEXT")]
        public string JsonEnvio { get; set; }

        /// <summary>
        /// Resposta da requisição para envio do cupom
        /// </summary>
        [Column("json_resposta", TypeName = "MEDIUMTEXT")]
        public string JsonResposta { get; set; }

        [Column("imediato")]
        public short Imediato { get; set; }

        /// <summary>
        /// Builds one pending receipt from the row the reader is on. caixa is parsed from its text,
        /// so any integer-looking value works. id and loja must be Int32 and imediato Int16, or the
        /// casts throw. A NULL in any of them also throws.
        /// </summary>
        internal static CupomPendente Preencher(IDataReader reader)
        {
            return new CupomPendente()
            {
                Id = (Int32)reader["id"],
                Caixa = Int32.Parse(reader["caixa"].ToString()),
                DataHora = (DateTime)reader["data"],
                Loja = (Int32)reader["loja"],
                Rv = reader["cupom"].ToString(),
                JsonEnvio = reader["json_envio"].ToString(),
                JsonResposta = reader["json_resposta"].ToString(),
                Imediato = (short)reader["imediato"]
            };
        }
    }
}
