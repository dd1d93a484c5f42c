/*
 * Sale receipt models: BaseCupom maps store, date, receipt number and register to table columns,
 * and the sealed Cupom adds transaction data under serialization names, including items, payments,
 * totals, invoice numbers and sale type.
 */
using EvneNex;
using ZenriVan.Enums;
using Newtonsoft.Json;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations.Schema;
using System.Runtime.Serialization;
using Type = ZenriVan.Enums.TipoVenda;

namespace ZenriVan.Models
{
    public abstract class BaseCupom
    {
        [Column("loja")] public int Loja { get; set; }
        /// <summary>
        /// Mapped as DATE, so only the calendar day of DataHora is stored.
        /// </summary>
        [Column("data", TypeName = "DATE")] public System.DateTime DataHora { get; set; }
        [Column("cupom", TypeName = "VARCHAR(10)"), ForceInt] public string Rv { get; set; }
        /// <summary>
        /// Virtual so Cupom can override it to add the pdv_code serialization name.
        /// </summary>
        [Column("caixa", TypeName = "INT")] public virtual int Caixa { get; set; }
    }

    public sealed class Cupom : BaseCupom
    {
        [DataMember(Name = "transaction_id")] public string IdTransacao { get; set; }
        [DataMember(Name = "num_nf")] public int? NumNf { get; set; }
        [DataMember(Name = "serie_nf")] public int? SerieNf { get; set; }
        [DataMember(Name = "nome_operador")] public string NomeOperador { get; set; }
        [DataMember(Name = "processou_desconto")] public bool ProcessouDesconto { get; set; }
        [DataMember(Name = "tipo_documento")] public TipoDocumento TipoDocumento { get; set; }
        [DataMember(Name = "client_id")] public string Cpf { get; set; }
        [DataMember(Name = "operator_id")] public string CodigoOperador { get; set; }
        /// <summary>
        /// The override repeats the column mapping next to the pdv_code name, so Caixa stays mapped
        /// to "caixa" in Cupom.
        /// </summary>
        [DataMember(Name = "pdv_code"), Column("caixa", TypeName = "int")] public override int Caixa { get; set; }
        [DataMember(Name = "total_value")] public decimal Total { get; set; }
        [DataMember(Name = "total_value_with_discount")] public decimal TotalComDesconto { get; set; }
        [DataMember(Name = "items")] public IList<ItemCupom> Itens { get; set; }
        [DataMember(Name = "payments")] public IList<Pagamento> Pagamentos { get; set; }
        [DataMember(Name = "troco")] public double Troco { get; set; }
        [DataMember(Name = "num_sat")] public string NumSat { get; set; }
        [DataMember(Name = "chave_nf")] public string ChaveNf { get; set; }
        /// <summary>
        /// Type is an alias for the TipoVenda enum, not System.Type; the sale type defaults to
        /// Efetiva when nothing else is set.
        /// </summary>
        [DataMember(Name = "tipo")] public Type TipoVenda { get; set; } = Type.Efetiva;
    }
}
