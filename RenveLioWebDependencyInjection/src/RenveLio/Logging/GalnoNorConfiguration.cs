namespace RenveLio.Logging
{
    public class GalnoNorConfiguration
    {
        /// <summary>
        /// Pasta onde o arquivo de log é gravado.
        /// </summary>
        public string CaminhoArquivo { get; set; }
    }
}
