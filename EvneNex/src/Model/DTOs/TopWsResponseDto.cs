/*
 * Pairs a raw XML string with a typed Response value of type T.
 */
namespace EvneNex.Model.DTOs
{
    public class TopWsResponseDto<T>
    {
        public string Xml { get; set; }

        public T Response { get; set; }
    }
}
