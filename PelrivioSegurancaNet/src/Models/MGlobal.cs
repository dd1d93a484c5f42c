/*
 * Groups small data holders used across the library. They cover MySQL connection parameters, rows
 * of schema column metadata kept in one static shared list, the outcome of an execution, a user
 * record with a check date, and an error log entry.
 */
using System;
using System.Collections.Generic;

namespace Pelrivio.Seguranca.Net.Models
{
    public class MGlobal
    {
        public class mConexao
        {
            public string Servidor { get; set; }
            public string NomeBanco { get; set; }
            public string PortaBanco { get; set; }
            public string Usuario { get; set; }
            public string Senha { get; set; }

            /// <summary>
            /// Starts false, so a connection description does not ask for a test unless a caller
            /// sets this.
            /// </summary>
            public bool TesteConexao { get; set; } = false;

        }


        public class MShemaMySQL
        {
            /// <summary>
            /// Static, so every caller shares one list of schema rows.
            /// </summary>
            private static List<MShemaMySQL> _listShema;

            public static List<MShemaMySQL> ListShema
            {
                // Reading creates an empty list when none is set, and assigning null makes the
                // next read start a new empty list.
                get => _listShema ?? (_listShema = new List<MShemaMySQL>());
                set => _listShema = value;
            }

            public string Table_Schema { get; set; }

            public string Table_Name { get; set; }

            public string Column_Name { get; set; }

            public string Data_Type { get; set; }

            public string Tipo { get; set; }
        }

        /// <summary>
        /// Nothing in this class links these fields: ExecutadocomExito, Exception and
        /// RegistrosAfetados are each set on their own by whoever fills the result.
        /// </summary>
        public class hExecucao
        {
            public Exception Exception { get; set; }

            /// <summary>
            /// Held as a long rather than an int, so it can carry counts beyond the int range.
            /// </summary>
            public long RegistrosAfetados { get; set; }

            public bool ExecutadocomExito { get; set; }

        }
        public class UserMysql
        {
            public long Id { get; set; }
            /// <summary>
            /// Records when this user entry was checked; the class does no comparison on it.
            /// </summary>
            public DateTime DataVerificacao { get; set; }
        }

        public class MLogErro
        {
            public string NumeroErro { get; set; }
            public string Descricao { get; set; }
            public string Modulo { get; set; }
            public string Rotina { get; set; }
        }
    }
}
