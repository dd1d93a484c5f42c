namespace CydeRo.Model
{
    /// <summary>
    /// Resposta dos processos do painel junto ao serviço (inutilização e atualizações que a
    /// seguem): o retorno da SEFAZ com cStat em texto, o XML em base64 e uma mensagem.
    /// </summary>
    public class RetornoWsProcessos
    {
        public string Xml { get; set; }
        public RetornoInutilizacao Response { get; set; }
        public bool UltimaNFCeCheio { get; set; }
        public string Message { get; set; }
    }

    public class RetornoInutilizacao
    {
        public InfRetornoInutilizacao infInut { get; set; } = new InfRetornoInutilizacao();
    }

    public class InfRetornoInutilizacao
    {
        public string cStat { get; set; }
        public string xMotivo { get; set; }
        public string nProt { get; set; }
    }
}
