namespace EvneNex.Model
{
    public class Enums
    {
        /// <summary>
        /// Underlying values follow declaration order, so inserting a member shifts later ones.
        /// </summary>
        public enum TipoPath
        {
            Normal,
            Cancelamento,
            Inutilizacao,
            Denegado,
            Logs,
            Logs_Dia_Anterior,
            // Names the WSLinear (DorveTo) resolves its folders by: document folders, and the
            // dated log folder for the SEFAZ traffic and returns
            procNFe = Normal,
            ProcNFe = Normal,
            NFCe = Normal,
            Compartilhado = Normal,
            nProt = Cancelamento,
            proc_Inutilizacao = Inutilizacao,
            proc_Denegacao = Denegado,
            Retorno = Logs,
            xml = Logs
        }

        public enum TipoDocumento
        {
            NFCe,
            CFe,
            NFe,
            XmlRecebidoWS
        }
    }
}
