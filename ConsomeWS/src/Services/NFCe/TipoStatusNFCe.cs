/*
 * Numeric codes for NFC-e status categories: contingencies, rejections and pending.
 */
namespace ConsomeWS.Services.NFCe
{
    enum TipoStatusNFCe
    {
        Contingências = 9,
        Rejeições = 5,
        Pendentes = 3
    }
}
