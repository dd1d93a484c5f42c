namespace CalmeNo.Enums
{
    /// <summary>
    /// Payment integrations. The member name is the nome_integracao value read from the integracao
    /// table.
    /// </summary>
    public enum Pagamento
    {
        SHIPAY,
        ITI
    }
}
