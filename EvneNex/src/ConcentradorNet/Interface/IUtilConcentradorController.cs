using MideZo.Models.Geral;
using System.Collections.Generic;

namespace EvneNex.ConcentradorNet.Interface
{
    /// <summary>
    /// Single lookup of all store companies, with no filter argument.
    /// </summary>
    public interface IUtilConcentradorController
    {
        /// <summary>
        /// Recupera as filiais cadastradas no banco de dados do linear
        /// </summary>
        /// <returns></returns>
        List<MEmpresa> RecuperaEmpresas();
    }
}
