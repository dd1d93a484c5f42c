/*
 * Lets a processing step receive its settings through a single Configurar call.
 */
namespace MideZo.Interfaces
{
    internal interface IProcessamentoConfiguravel
    {
        void Configurar(MideZo.Model.ProcessamentoConfiguracao configuracao);
    }
}
