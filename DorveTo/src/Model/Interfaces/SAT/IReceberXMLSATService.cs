using DorveTo.DTO;

namespace DorveTo.Model.Interfaces.SAT
{
    public interface IReceberXMLSATService
    {
        bool Processar(WsSATDto _satDto);
        bool Autorizacao(WsSATDto _satDto);
        bool Cancelamento(WsSATDto _satDto);
    }
}
