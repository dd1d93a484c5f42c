/*
 * Describes a cart as a data contract that lists its items, carries a transaction id and names a
 * fixed origin of pdv.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ZenriVan.Models.Mercafacil
{
    [DataContract]
    public class Carrinho
    {
        [DataMember(Name = "origin")]
        public const string Origin = "pdv";
        [DataMember(Name = "items")]
        public List<Item> Items { get; set; }
        [DataMember(Name = "transaction_id")]
        public String TransactionId { get; set; }
    }
}
