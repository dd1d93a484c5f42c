namespace MideZo.Model.Scanntech
{
    /// <summary>
    /// State of a closing in scanntech_venda_logs (fechamento_*_transmitido): 0 is pending, 1 sent,
    /// 2 refused or failed, as the log queries count them.
    /// </summary>
    public enum ScanntechTransmissao
    {
        TransmitidoOk = 1,
        TransmitidoException = 2
    }

    /// <summary>Sales channel sent with each Scanntech sale (codigoCanalVenta).</summary>
    public enum CanalVenta
    {
        VentaLocal = 1
    }
}
