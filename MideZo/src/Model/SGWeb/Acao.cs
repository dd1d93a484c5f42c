namespace MideZo.Model.SGWeb
{
    /// <summary>
    /// Operation of a SGWeb queue row (operacao column) and of a partner log entry. Inserir,
    /// Editar and Excluir follow the numbering of the Scudra queue (1, 2, 3); Salvar and
    /// Pesquisar are the log's own operations.
    /// </summary>
    public enum Acao
    {
        Inserir = 1,
        Editar = 2,
        Excluir = 3,
        Salvar = 4,
        Pesquisar = 5
    }
}
