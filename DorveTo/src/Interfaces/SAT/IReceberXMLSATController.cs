using DorveTo.DTO;
using EvneNex;
using EvneNex.Model;

namespace DorveTo.Interfaces.SAT
{
    public interface IReceberXMLSATController
    {
        retWsLinear Post(WsSATDto Arquivo);
    }
}
