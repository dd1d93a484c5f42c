/*
 * Holds one web service endpoint's settings: CodUF, UF, Servico, Versao, Url, timeout, ModeloDoc,
 * TpAmb and DataAlteracao. TIMEOUT_TRANSMISSAO and TIPO_AMBIENTE_NFCE are static, so one value is
 * shared by all instances.
 */
using System;
using EvneNex.Sefaz;

namespace EvneNex.Model.Sefaz
{
    public class ConfiguracaoUrlWs
    {
        public static int TIMEOUT_TRANSMISSAO { get; set; }

        public static string TIPO_AMBIENTE_NFCE { get; set; }

        public string CodUF { get; set; }

        public string UF { get; set; }

        public int TimeoutWS { get; set; }

        public Servico Servico { get; set; }

        public string Versao { get; set; }

        public string Url { get; set; }

        public string SefazAut { get; set; }

        public int ModeloDoc { get; set; }

        public short TpAmb { get; set; }

        public DateTime DataAlteracao { get; set; }
    }
}
