/*
 * NFC-e status groups. Their explicit codes, 5, 3 and 9, are not declared in numeric order.
 */
using System.Windows.Forms;
using CydeRo.Interfaces;
using CydeRo.Model.AnaliseVendas;
using Newtonsoft.Json.Linq;

namespace CydeRo.Services.PainelNfce
{
    internal enum TipoStatusNFCe
    {
        Rejeições = 5,
        Pendentes = 3,
        Contingências = 9
    }
}
