/*
 * Reads the operators of a branch, plus those stored under company 999, and serializes them as a
 * JSON object holding an operators array. It posts that object to the operator endpoint and logs
 * both the request and the response. Exportar drives this flow, and RecuperaOperadores builds the
 * payload from the database.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;
using ZenriVan.DatabaseLoggers;
using Newtonsoft.Json;
using LinearMonitorCommons.DB;
using System;
using System.Data;
using MideZo.Interfaces.MercaFacil;
using MideZo.Interfaces.Mercafacil;
using System.Net.Http;

namespace MideZo.Model.MercaFacil
{
    [DataContract]
    public class OperadorMercaFacil : IExportacaoOperadorService
    {

        [DataMember(Name = "operators")]
        public IList<Operator> Operators { get; set; }

        /// <summary>
        /// Does nothing unless the integration is configured for the branch, and returns true
        /// either way. An error status from the server shows only in the log row, never in the
        /// return value.
        /// </summary>
        public Boolean Exportar(Integracao integracao, MelroNiaMonitorRealTimeLogger realTimeLogger)
        {
            if (Integracao.MercaFacilConfigurado(integracao.Filial))
            {
                var json = JsonConvert.SerializeObject(RecuperaOperadores(integracao.Filial));
                // The JSON is serialized once and that same string is both posted and passed to
                // the log.
                HttpResponseMessage restResponse = Http.Post(Http.BaseUrl + EndPoint.OPERADOR, json, integracao.Filial);
                LogHttp.RegistrarLogEnvio(restResponse, json, LogHttp.IntegracaoMercaFacil.Operador);
            }
            return true;
        }

        /// <summary>
        /// Recupera objeto de operadores sendo exportado
        /// </summary>
        /// <param name="filial">Empresa que está realizando a integração.</param>
        /// <returns></returns>
        public static OperadorMercaFacil RecuperaOperadores(Int32 filial)
        {
            OperadorMercaFacil operadorMercaFacils = new OperadorMercaFacil();

            operadorMercaFacils.Operators = new List<Operator>();

            // The column aliases match the Operator member names. Birth_date and gender are always
            // sent as empty strings.
            String SQL = $@"select numero as id, cpf as document_no, nome as name, '' as birth_date, '' as gender
                           from operador where empresa = {filial} or empresa = 999 order by id";

            // Using blocks close in reverse order, so the reader is disposed before its
            // connection.
            using (IDbConnection conn2 = DBHelper.ConexaoBD())
            using (var reader = DBHelper.RecuperaReader(SQL, conn2))
            {
                while (reader.Read())
                {
                    Operator operador = new Operator();

                    operador.Id = reader.GetString(reader.GetOrdinal("id"));
                    operador.DocumentNo = reader.GetString(reader.GetOrdinal("document_no"));
                    operador.Name = reader.GetString(reader.GetOrdinal("name"));
                    operador.BirthDate = reader.GetString(reader.GetOrdinal("birth_date"));
                    operador.Gender = reader.GetString(reader.GetOrdinal("gender"));

                    operadorMercaFacils.Operators.Add(operador);
                }
            }
            return operadorMercaFacils;
        }
    }
}
