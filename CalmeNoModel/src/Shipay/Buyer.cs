/*
 * Buyer details whose property names are the JSON field names themselves.
 */
using System;

namespace CalmeNo.Model.Shipay
{
    public class Buyer
    {
        public String cpf_cnpj { get; set; }
        public String email { get; set; }
        public String name { get; set; }
        public String phone { get; set; }

    }
}
