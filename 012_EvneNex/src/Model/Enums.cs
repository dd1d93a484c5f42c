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
            Logs_Dia_Anterior
        }

        public enum TipoDocumento
        {
            NFCe,
            CFe
        }
    }
}
