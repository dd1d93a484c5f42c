/*
 * Describes one table column: schema, table and column names, type, maximum length, nullability,
 * default, key and extra text, and position. Length and position are decimals, so any whole number
 * fits without int overflow.
 */
namespace MideZo.Models.Geral
{
    public class MShemaDB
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
    }
}
