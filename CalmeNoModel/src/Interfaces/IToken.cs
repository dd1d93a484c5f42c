namespace CalmeNo.Interfaces
{
    /// <summary>
    /// Bearer token source of an Http instance: Recuperar renews it when needed, then Chave holds it.
    /// </summary>
    public interface IToken
    {
        string Chave { get; }

        bool Recuperar();
    }
}
