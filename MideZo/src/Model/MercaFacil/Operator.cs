/*
 * Carries one operator row as a data contract. Its member names match the column aliases in the
 * operator query, so each column that is read maps to one JSON field.
 */
using System.Runtime.Serialization;

namespace MideZo.Model.MercaFacil
{
    [DataContract]
    public class Operator
    {
        [DataMember(Name = "id")]
        public string Id { get; set; }

        [DataMember(Name = "document_no")]
        public string DocumentNo { get; set; }

        [DataMember(Name = "name")]
        public string Name { get; set; }

        [DataMember(Name = "birth_date")]
        public string BirthDate { get; set; }

        [DataMember(Name = "gender")]
        public string Gender { get; set; }


        public Operator()
        {

        }
    }
}
