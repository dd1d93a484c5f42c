/*
 * Declares a private decimal field for the partial class clsRecriar.
 */
using EvneNex.Classes;

namespace EvneNex.Model
{
    public partial class clsRecriar
    {
        /// <summary>
        /// Holds zero until something assigns it.
        /// </summary>
        private decimal cValorExcIcms;
    }
}
