namespace DorveTo.Model
{
    public partial class PainelNFCe
    {
    }
}
