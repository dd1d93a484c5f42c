/*
 * Gives an entity a settable integer code and a read-only table name.
 */
namespace MideZo.Interfaces.IntegracaoKaizen
{
    public interface IKaizenEntidade
    {
        int Codigo { get; set; }
        string NomeTabela { get; }
    }
}
