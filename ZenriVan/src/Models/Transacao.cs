using ZenriVan.Enums;
using System;
using System.Data;

namespace ZenriVan.Models
{
    /// <summary>
    /// classe que representa uma transacao do smart tef
    /// </summary>
    public class Transacao
    {
        /// <summary>
        /// Id da transacao
        /// </summary>
        public string Id { get; set; }
        /// <summary>
        /// Rv do cupom
        /// </summary>
        public string Rv { get; set; }
        /// <summary>
        /// Caixa
        /// </summary>
        public string Caixa { get; set; }
        /// <summary>
        /// Filial
        /// </summary>
        public short Loja { get; set; }
        /// <summary>
        /// Data do cupom
        /// </summary>
        public DateTime Data { get; set; }
        /// <summary>
        /// Status da transacao
        /// </summary>
        public short Status { get; set; }
        /// <summary>
        /// Tipo do cancelamento
        /// </summary>
        public TipoCancelamento? TipoCancelamento { get; set; }
        /// <summary>
        /// Cpf do Cliente
        /// </summary>
        public string Cpf { get; set; }
        /// <summary>
        /// Json de retorno da transacao
        /// </summary>
        public string JsonRetorno { get; set; }
        /// <summary>
        /// Flag para indicar se a transacao possui erro
        /// </summary>
        public bool PossuiErro { get; set; }
        /// <summary>
        /// Data da requisicao
        /// </summary>
        public DateTime DataRequisicao { get; set; }
        /// <summary>
        /// Hora da requisicao
        /// </summary>
        public string HoraRequisicao { get; set; }
        /// <summary>
        /// Flag para indicar se ira indentificar o cliente
        /// </summary>
        public bool Identificar { get; set; } = true;

        /// <summary>
        /// Popula a classe a partir de um IDataReader
        /// </summary>
        /// <returns></returns>
        public static Transacao Fill(IDataReader reader)
        {
            // Casts need exact column types: loja and status must come back as Int16, and data and
            // data_requisicao as DateTime, or an InvalidCastException is thrown. A NULL there also
            // throws, while NULL text columns become empty strings. TipoCancelamento is not read
            // and stays null. Identificar is overwritten from the row, so its default of true only
            // applies to objects built elsewhere.
            return new Transacao()
            {
                Id = reader["id"].ToString(),
                Rv = reader["rv"].ToString(),
                Caixa = reader["caixa"].ToString(),
                Loja = (short)reader["loja"],
                Data = (DateTime)reader["data"],
                Status = (short)reader["status"],
                Cpf = reader["cpf"].ToString(),
                JsonRetorno = reader["json_retorno"].ToString(),
                PossuiErro = Convert.ToBoolean(reader["possui_erro"]),
                DataRequisicao = (DateTime)reader["data_requisicao"],
                HoraRequisicao = reader["hora_requisicao"].ToString(),
                Identificar = Convert.ToBoolean(reader["identificar"])
            };
        }
    }
}
