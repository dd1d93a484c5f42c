/*
 * Internal holder pairing a CST code string with a ClassTrib string.
 */
namespace DorveTo.Model.AnaliseNFCe
{
    internal class TabelaRTC
    {
        public string CST { get; set; }
        public string ClassTrib { get; set; }

    }
}
