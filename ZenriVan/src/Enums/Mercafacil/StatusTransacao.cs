/*
 * Mercafacil transaction stages; Confirm (3) is the confirmed status for Mercafacil and iDever.
 */
namespace ZenriVan.Enums.Mercafacil
{
    public enum StatusTransacao
    {
        Start = 0,
        PreApply = 1,
        Apply = 2,
        Confirm = 3,
        Cancel = 4
    }
}
