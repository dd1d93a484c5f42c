using System.Linq;

namespace CalmeNo.Extensions
{
    public static class StringExtensions
    {
        /// <summary>
        /// Joins a base URL and path segments with single slashes: "http://h/api/".CombineUrl("order", "1")
        /// gives "http://h/api/order/1".
        /// </summary>
        public static string CombineUrl(this string url, params string[] segmentos)
        {
            return segmentos.Aggregate(url ?? "", (atual, segmento) => atual.TrimEnd('/') + "/" + (segmento ?? "").TrimStart('/'));
        }
    }
}
