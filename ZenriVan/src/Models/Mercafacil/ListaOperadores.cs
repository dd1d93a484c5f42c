/*
 * Loads operators from the database into a list that serializes under operators, either all of
 * them for a branch or only those changed or registered since a given time. Both queries extend
 * the same base SELECT, whose aliases match the names Preencher reads. Both also include rows
 * whose empresa is 999 alongside the branch's own.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Runtime.Serialization;
using EvneNex.DB;

namespace ZenriVan.Models.Mercafacil
{
    [DataContract]
    public class ListaOperadores
    {
        public const string SQL_TODOS = @"SELECT numero AS id, cpf AS document_no, nome AS name FROM operador";

        [DataMember(Name = "operators")]
        public List<Operador> Operadores { get; set; }

        internal static ListaOperadores Alteracoes(DateTime dataBusca,int filial)
        {
            var list = new ListaOperadores{ Operadores = new List<Operador>()};
            // A row qualifies if either its change time or its registration time is at or after
            // dataBusca.
            var query = SQL_TODOS +$" where (data_hora_alteracao >= '{dataBusca:yyyy-MM-dd HH:mm:ss}' || data_hora_cadastro >= '{dataBusca:yyyy-MM-dd HH:mm:ss}') and (empresa = {filial} or empresa = 999)";
            using (var conn = DBHelper.ConexaoBD(EvneNex.DB.BancoConexao.DBLinear))
            {
                using (var reader = DBHelper.RecuperaReader(query, conn, -1, CommandBehavior.Default))
                {
                    while (reader.Read())
                    {
                        list.Operadores.Add(Preencher(reader));
                    }
                }
            }
            return list;
        }

        internal static ListaOperadores Todos(int filial)
        {
            var list = new ListaOperadores { Operadores = new List<Operador>() };
            var query = SQL_TODOS +$" where (empresa = {filial} or empresa = 999)";

            using (var conn = DBHelper.ConexaoBD(EvneNex.DB.BancoConexao.DBLinear))
            {
                using (var reader = DBHelper.RecuperaReader(query, conn, -1, CommandBehavior.Default))
                {
                    while (reader.Read())
                    {
                        list.Operadores.Add(Preencher(reader));
                    }
                }
            }

            return list;
        }

        /// <summary>
        /// id and document_no go through ToString, so a database null becomes an empty string,
        /// while the name cast requires a non-null string value.
        /// </summary>
        private static Operador Preencher(IDataReader reader)
        {
            return new Operador
            {
                Codigo = reader["id"].ToString(),
                CPF = reader["document_no"].ToString(),
                Nome = (string)reader["name"]

            };
        }
    }
}
