/*
 * Holds one payment method's description with its total, discount and surcharge amounts.
 */
namespace MideZo.Model.SGWeb.AppPromocao
{
    /// <summary>
    /// Classe de Finalizadoras
    /// </summary>
    public class Finalizadoras
    {
        public string descricao { get; set; }
        public decimal total { get; set; }
        public decimal desconto { get; set; }
        public decimal acrescimo { get; set; }
    }
}
