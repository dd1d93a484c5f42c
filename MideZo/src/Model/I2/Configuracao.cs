/*
 * Holds one branch's settings for the I2 integration and builds them from the loaded integration
 * records. RecuperaTodasPorEmpresa turns each i2ecommerce Integracao record into a Configuracao.
 * It copies the base URL, credentials and enabled flag, and reads the branch's ECOMMERCE_CAMINHO
 * parameter as the file directory. Request builds every URL and credential query from BaseUrl,
 * Observacao, Usuario and Token. ArquivoXml writes order files into DiretorioArquivos.
 */
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using System.Collections.Generic;
using EvneNex.DB;

namespace MideZo.Model.I2
{
    /// <summary>
    /// Armazena as configurações de cada filial.
    /// </summary>
    public class Configuracao
    {
        public string Usuario { get; set; }
        public string Token { get; set; }
        public string BaseUrl { get; set; }
        public bool Habilitado { get; set; }
        /// <summary>
        /// Sent as the prefixo query value by Request.RecuperaInformacoesSeguranca, next to Usuario
        /// and Token.
        /// </summary>
        public string Observacao { get; set; }
        public int CodigoEmpresa { get; set; }
        string diretorioArquivos;
        public string DiretorioArquivos
        {
            get { return diretorioArquivos; }
            // A backslash is appended when missing, so "C:\pedidos" is stored as "C:\pedidos\". A
            // null value throws at EndsWith.
            set {
                if (!value.EndsWith(@"\"))
                {
                    value += @"\";
                }
                diretorioArquivos = value;
            }
        }

        /// <summary>
        /// Recupera todas as configurações por empresa
        /// </summary>
        /// <returns></returns>
        public static List<Configuracao> RecuperaTodasPorEmpresa()
        {
            List<Configuracao> configuracoes = new List<Configuracao>();
            List<Integracao> integracoes = Integracao.CarregaIntegracoes(Integracao.IdIntegracao.i2ecommerce, false, "");

            foreach (Integracao item in integracoes)
            {
                Configuracao config = new Configuracao();
                config.BaseUrl = item.BaseUrl;
                config.CodigoEmpresa = item.Filial;
                config.Usuario = item.Usuario;
                config.Habilitado = item.Habilitado;
                config.Observacao = item.Observacao;
                config.Token = item.Token;
                // Assigned through the setter above, so each branch's directory gets its trailing
                // backslash.
                config.DiretorioArquivos = Helper.RecuperarParametro<string>("ECOMMERCE_CAMINHO", item.Filial);
                configuracoes.Add(config);
            }

            return configuracoes;
        }

    }
}
