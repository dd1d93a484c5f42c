using System;

namespace ZenriVan.Models
{
    /// <summary>
    /// Classe para identificar o loginfo correto referente a filial do cliente
    /// </summary>
    public class Controle
    {
        /// <summary>
        /// Código da filial
        /// </summary>
        public int Filial { get; set; }

        /// <summary>
        /// Data configurada no Loginfo
        /// </summary>
        public DateTime DataUltimaExportacao { get; set; }

        /// <summary>
        /// possui erro
        /// </summary>
        public  bool PossuiErro { get; set; }

        /// <summary>
        /// json de envio da requisicao
        /// </summary>
        public string JsonEnvio { get; set; }

        /// <summary>
        /// json de retorno da requisicao
        /// </summary>
        public string JsonResposta { get; set; }

        /// <summary>
        /// Construi o objeto com os dados de controle
        /// </summary>
        /// <param name="filial">Código da filial</param>
        /// <param name="data">Data configurada no Loginfo</param>
        /// <returns></returns>
        public static Controle Construir(int filial, DateTime data, bool possuiErro, string jsonEnvio = "", string jsonResposta = "")
        {
            // jsonEnvio and jsonResposta default to empty strings, not null. Callers passing only
            // branch, date and error flag still get non-null JSON fields.
            return new Controle() { Filial = filial, DataUltimaExportacao = data, PossuiErro = possuiErro, JsonEnvio = jsonEnvio, JsonResposta = jsonResposta };
        }
    }
}
