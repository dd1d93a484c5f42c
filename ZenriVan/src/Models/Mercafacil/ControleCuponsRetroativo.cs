using System;

namespace ZenriVan.Models.Mercafacil
{
    /// <summary>
    /// Classe que representa o modelo do controle para retorativo de cupons
    /// </summary>
    internal class ControleCuponsRetroativo
    {
        /// <summary>
        /// Filial da exportação
        /// </summary>
        public int Filial { get; set; }

        /// <summary>
        /// Data inicio do timestamp da exportação
        /// </summary>
        public DateTime DataInicio { get; set; }

        /// <summary>
        /// Data fim do timestamp da exportação
        /// </summary>
        public DateTime DataFim { get; set; }

        /// <summary>
        /// verificar se a exportação já foi exportada ou não
        /// </summary>
        public short Exportado { get; set; }

        /// <summary>
        /// json de envio da requisição
        /// </summary>
        public string JsonEnvio { get; set; }

        /// <summary>
        /// json de retorno da requisição
        /// </summary>
        public string JsonRetorno { get; set; }
    }
}
