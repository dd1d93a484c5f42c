namespace RenveLio.Entities
{
    /// <summary>
    /// Configuração do Linear Transportador (linha única de wstransportador_configuracoes, lida e
    /// gravada por EvneNex.Model.ConfiguradorTransportador); Porta é a porta da API, dada na partida.
    /// </summary>
    public class ConfiguracaoTransportador
    {
        public bool Habilitado { get; set; }
        public string Identificador { get; set; }
        public bool HabilitarTodosPdvs { get; set; }
        public string Porta { get; set; }
    }
}
