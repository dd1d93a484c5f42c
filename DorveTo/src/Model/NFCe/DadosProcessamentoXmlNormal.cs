/*
 * A plain holder with no logic that groups a store number, a parsed authorization reply, the raw
 * reply and sent XML, transmission data and an integer type.
 */
using DorveTo.Controllers;

namespace DorveTo.Model.NFCe
{
    class DadosProcessamentoXmlNormal
    {
        public int Loja { get; set; }
        public LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe StrRetorno { get; set; }
        public string RetXML { get; set; }
        public WsNFCeController.DadosTX DadosTX { get; set; }
        public string StrXmlEnvio { get; set; }
        public int TipoProc { get; set; }
    }
}
