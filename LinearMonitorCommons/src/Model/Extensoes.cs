using System;
using System.Data;
using System.Reflection;

namespace LinearMonitorCommons.Model
{
    /// <summary>
    /// Extension forms of helpers the monitor's models call on the value itself
    /// (ex.TrataErroLog(...), data.FormataData(), json.DeserializeJSon&lt;T&gt;(), reader.HasRow()).
    /// </summary>
    public static class Extensoes
    {
        public static void TrataErroLog(this Exception ex, MethodBase metodo, string observacoes = null)
            => EvneNex.DB.DBHelper.TrataErroLog(ex, metodo, observacoes);

        public static string FormataData(this DateTime data) => Helper.FormataData(data);

        public static bool HasRow(this IDataReader reader) => EvneNex.DB.DBHelper.HasRow(reader);

        public static T DeserializeJSon<T>(this string json) => BaseModel.DeserializeJSon<T>(json);

        public static string F(this string formato, params object[] valores) => string.Format(formato, valores);
    }
}
