namespace CalmeNo.Interfaces
{
    /// <summary>
    /// Payment-transaction service of an integration (the Shipay services of the register and of
    /// the server implement it); callers use the concrete classes.
    /// </summary>
    public interface ITransacoesServices
    {
    }
}
