/*
 * Data-contract wrapper that serializes a decimal under the JSON name "amount"; the empty
 * constructor lets a serializer create it.
 */
using CalmeNo.Logging.Shipay;
using Newtonsoft.Json;
using RestSharp;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace CalmeNo.Model.Shipay
{
    [DataContract]
    class Amount
    {
        public Amount(decimal amount)
        {
            Value = amount;
        }
        public Amount() { }
        [DataMember(Name = "amount")]
        public decimal Value { get; set; }
    }
}
