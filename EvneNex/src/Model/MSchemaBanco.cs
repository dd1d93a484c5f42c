/*
 * Describes one column of a database schema, with its table, name, type, length, nullability,
 * default, key and position, and keeps one static list of such rows for the whole process.
 */
using System.Collections.Generic;
using EvneNex.DB;
using static EvneNex.DB.DBHelper;

namespace EvneNex.Model
{
    public class MSchemaBanco
    {
        public string Table_Name { get; set; }
        public string Column_Name { get; set; }
        public string Data_Type { get; set; }
        public decimal Character_Maximum_Length { get; set; }

        public bool Is_Nullable { get; set; }

        public string Column_Default { get; set; }
        public string Extra { get; set; }

        public string Column_Key { get; set; }
        public decimal Ordinal_Position { get; set; }
        public string Table_Schema { get; set; }

        /// <summary>
        /// Shared by every caller in the process. The getter creates an empty list on first use,
        /// and again after null has been assigned, so readers never get null.
        /// </summary>
        private static List<MSchemaBanco> _listaSchema;

        public static List<MSchemaBanco> ListaShema
        {
            get
            {
                if (_listaSchema == null)
                {
                    _listaSchema = new List<MSchemaBanco>();
                }
                return _listaSchema;
            }
            set { _listaSchema = value; }
        }
    }
}
