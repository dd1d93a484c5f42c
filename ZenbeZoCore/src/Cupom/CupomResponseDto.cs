/*
 * Data shapes for recovering a receipt through the API: a request with the receipt number and the
 * register, and a response with a status and lists of active and cancelled items.
 */
namespace ZenbeZo.Core.Cupom;

public class CupomRequestDto
{
    public int NumeroCupom { get; set; }
    
    public int CaixaCancelamento { get; set; }
}


public class ItemCancelado
{
    /// <summary>
    /// null! only silences the nullability check; these strings stay null until assigned.
    /// </summary>
    public string Tipo { get; set; } = null!;


    public string NumeroCupom { get; set; } = null!;


    public string Caixa { get; set; } = null!;


    public string Empresa { get; set; } = null!;


    public string Item { get; set; } = null!;


    public string CodBarra { get; set; } = null!;


    public decimal Quantidade { get; set; }


    public decimal PrecoUnitario { get; set; }
}
 

 /// <summary>
 /// Same fields as ItemCancelado plus the discount amount and its optional type.
 /// </summary>
 public class ItemCupom
{
    public string Tipo { get; set; } = null!;


    public string NumeroCupom { get; set; } = null!;


    public string Caixa { get; set; } = null!;


    public string Empresa { get; set; } = null!;


    public string Item { get; set; } = null!;


    public string CodBarra { get; set; } = null!;


    public decimal Quantidade { get; set; }


    public decimal PrecoUnitario { get; set; }


    public decimal Desconto { get; set; }


    public string? TipoDesconto { get; set; }
}


public class RecuperaCupomDto
{
    /// <summary>
    /// Declared nullable despite the null! initializer, so callers must still handle a null status.
    /// </summary>
    public string? Status { get; set; } = null!;

    
    /// <summary>
    /// Both lists start empty on a new instance rather than null.
    /// </summary>
    public List<ItemCupom> Itens { get; set; } = new();


    public List<ItemCancelado> ItensCancelados { get; set; } = new();
}
