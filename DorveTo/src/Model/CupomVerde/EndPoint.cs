namespace DorveTo.Model.CupomVerde
{
    public class EndPoint
    {
        //------------------------------------------------------------
        // Envia XML da NFCe para CupomVerde
        //
        // POST         v2/integracao/upload
        // Headers*     x-api-key
        // -------------------------------------------------------------
        public const string ENVIOXML = "v2/integracao/upload";

        //---------------------------------------------------------------
        // Cancela Envio de XML NFCe
        //
        // POST        v2/integracao/cancelamentos/{chave de nfce}
        // Headers*    x-api-key 
        //----------------------------------------------------------------
        public const string CANCELARENVIOXML = "v2/integracao/cancelamentos";
    }
}
