/*
 * Transporter actions, with implicit values 0 through 4.
 */
namespace CydeRo.Model
{
    public enum FuncaoTransportador
    {
        Iniciar,
        Encerrar,
        Reiniciar,
        SalvarConfiguracoes,
        ReinicializacaoNecessaria
    }
}
