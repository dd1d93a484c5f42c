/*
 * Describes one sale receipt as a JSON contract whose snake_case names come from the DataMember
 * attributes, and offers a query that finds the latest sale time in a period. The day is written
 * through a custom converter, while the time of day travels as a separate string. The JsonIgnore
 * properties stay on the object but are left out of the JSON. The static lookup walks the months
 * of the period, asks a table-name service for each month's sale table, and keeps the newest
 * maximum found.
 */
using ZenriVan.JsonConverter;
using ZenriVan.Services;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using EvneNex.DB;

namespace ZenriVan.Models.Mercafacil
{
    [DataContract]
    public class CupomDto
    {
        [DataMember(Name = "origin")]
        public const string Origin = "pdv";

        [DataMember(Name = "transaction_id")]
        public string IdTransacao { get; set; }

        [DataMember(Name = "client_id")]
        public string Cpf { get; set; }

        [DataMember(Name = "operator_id")]
        public string CodigoOperador { get; set; }

        [DataMember(Name = "pdv_code")]
        public string CodigoPdv { get; set; }

        [DataMember(Name = "coupon")]
        public string CodigoCupom { get; set; }

        [DataMember(Name = "total_value")]
        public decimal Total { get; set; }

        [DataMember(Name = "total_value_with_discount")]
        public decimal TotalComDesconto { get; set; }

        /// <summary>
        /// Serialized as year-month-day only, so any time part is dropped from the JSON; the time
        /// goes out separately through Hora.
        /// </summary>
        [JsonConverter(typeof(DateFormatConverter),"yyyy-MM-dd")]
        [DataMember(Name = "date")]
        public DateTime Data { get; set; }

        [DataMember(Name = "time")]
        public string Hora { get; set; }

        [DataMember(Name = "items")]
        public IList<ItemCupomDto> Itens { get; set; }

        [DataMember(Name = "payments")]
        public IList<PagamentoDto> Pagamentos { get; set; }

        /// <summary>
        /// Left out of the JSON; the profile's name-based mapping fills these from the same-named
        /// members of the source receipt.
        /// </summary>
        [JsonIgnore]
        public int Loja { get; set; }

        [JsonIgnore]
        public string Caixa { get; set; }

        [JsonIgnore]
        public string Rv { get; set; }

        [JsonIgnore]
        public DateTime DataHora { get; set; }

        /// <summary>
        /// Shared across calls of the static lookup, which uses it to get each month's sale table
        /// name.
        /// </summary>
        private static NomesTabelaService _tabelaService = new NomesTabelaService();

        /// <summary>
        /// Queries one sale-log table per month in the period for the branch. Each month's result
        /// replaces the one before it, so the returned value comes from the last month whose table
        /// has a matching sale. Null when nothing is found.
        /// </summary>
        internal static DateTime? BuscarUltimaDataPeriodo(int filial, DateTime dataInicio, DateTime dataFim, bool retroativo)
        {
            var lstCupons = new List<CupomDto>();

            DateTime? ultimaDataConsiderada = null;

            var currentDate = dataInicio;

            using (var dbAux = DBHelper.ConexaoBD(BancoConexao.DBLinear))
            {
                // Compares first-of-month values, so the loop runs once per calendar month from
                // dataInicio's month through dataFim's, whatever the day parts are; a start on the
                // 20th and an end on the 5th two months later gives three passes. AddMonths clamps
                // the day at month end, which can shift the day but does not skip a month.
                for (; new DateTime(currentDate.Year, currentDate.Month, 1) <=
                       new DateTime(dataFim.Year, dataFim.Month, 1); currentDate = currentDate.AddMonths(1))
                {
                    var notaFiscalTable = _tabelaService.TabelaLogVenda(filial, currentDate);

                    // Months without a sale table are skipped instead of failing the query.
                    if (!DBHelper.TabelaExistente(notaFiscalTable, dbAux))
                        continue;
                    // The range filter is the whole period, not just this month, so each month's
                    // table is searched with the same bounds; data and hora are joined into one
                    // datetime for both the MAX and the comparison.
                    var query = $"select max(CAST(CONCAT(data,' ',hora) AS DATETIME)) as data FROM {notaFiscalTable} v where loja = {filial} " +
                               $" and CAST(CONCAT(v.data,' ',v.hora) AS DATETIME) between '{dataInicio:yyyy-MM-dd HH:mm:ss}' and '{dataFim:yyyy-MM-dd HH:mm:ss}'";

                    // For retroactive runs, only rows with tipo 1 count.
                    if (retroativo)
                        query += " and v.tipo = 1";


                    using (var cmd = dbAux.CreateCommand())
                    {

                        object objData;
                        cmd.CommandText = query;
                        cmd.Connection = dbAux;

                        // ExecuteScalar returns the first column of the single aggregate row.
                        objData = cmd.ExecuteScalar();

                        // MAX over no matching rows returns DBNull, which keeps the previous result.
                        ultimaDataConsiderada = objData == DBNull.Value ? ultimaDataConsiderada : objData as DateTime?;
                    }
                }
            }

            return ultimaDataConsiderada;
        }
    }
}
