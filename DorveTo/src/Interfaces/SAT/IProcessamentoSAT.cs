/*
 * Declares a contract of three bool-returning operations, each taking one WsSATDto.
 */
using DorveTo.DTO;

namespace DorveTo.Interfaces.SAT
{
    public interface IProcessamentoSAT
    {
        bool SalvarXML(WsSATDto _satDTO);
        bool GravarWSArqs(WsSATDto _satDTO);
        bool GravarLogCFe(WsSATDto _satDTO);
    }
}
