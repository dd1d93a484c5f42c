/*
 * Models a messaging reply: the transaction id, whether to show a message, and the message itself.
 * The message may ask for input with a field identifier, a mask and length bounds, and may offer
 * buttons. Each button carries a tag and a flag that says whether choosing it ends the message
 * flow. Unlike the other replies here, the time is kept as a string.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ZenriVan.Models.Mercafacil
{
    [DataContract]
    public class MensageriaResponse : GenericResponse
    {
        [DataMember(Name = "transaction_id")]
        public string TransactionId { get; set; }

        [DataMember(Name = "message")]
        public Message Message { get; set; }

        [DataMember(Name = "should_display_message")]
        public bool ShouldDisplayMessage { get; set; }

        [DataMember(Name = "requestId")]
        public string RequestId { get; set; }

        [DataMember(Name = "datetime")]
        public string Datetime { get; set; }
    }

    [DataContract]
    public class Message
    {
        [DataMember(Name = "text")]
        public string Text { get; set; }

        [DataMember(Name = "input")]
        public bool Input { get; set; }
      
        [DataMember(Name = "input_field_identifier")]
        public string InputFieldIdentifier { get; set; }

        [DataMember(Name = "input_mask")]
        public string InputMask { get; set; }

        /// <summary>
        /// MinLength and MaxLength stay 0 when absent from the JSON.
        /// </summary>
        [DataMember(Name = "min_length")]
        public int MinLength { get; set; }

        [DataMember(Name = "max_length")]
        public int MaxLength { get; set; }

      

        [DataMember(Name = "responses")]
        public List<ResponseButton> ResponsesButtons { get; set; }
    }

   

    [DataContract]
    public class ResponseButton
    {
        [DataMember(Name = "button")]
        public string Button { get; set; }

        [DataMember(Name = "tag")]
        public string Tag { get; set; }

        [DataMember(Name = "end_message_flow")]
        public bool EndMessageFlow { get; set; }
    }
}
