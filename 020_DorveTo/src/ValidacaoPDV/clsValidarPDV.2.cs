using RenveLio.Entities.API.Requests;
using RenveLio.Entities.API.Responses;
using LinearEstruturaXML.XML.WS;
using LinearEstruturaXML.WS;
using System.IO.Compression;
using System.Windows.Forms;
using EvneNex;
using EvneNex.Model;


namespace DorveTo.ValidacaoPDV
{
    public partial class clsValidarPDV
    {
    }
}
