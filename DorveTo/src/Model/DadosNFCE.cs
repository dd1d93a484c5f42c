/*
 * Carries nine long counters for an NFC-e panel, each serialized under its own property name.
 * RetornaDados builds a PainelAnaliseNFCe for one company and date and hands back the object that
 * panel produces for the given caixas.
 */
using System;
using System.Web;
using System.Runtime.Serialization;
using DorveTo.Model.AnaliseNFCe;
using EvneNex.Model;

namespace DorveTo.Model
{
    public class DadosNFCE : BaseModel
    {
        [DataMember(Name = "CadastroProdutos")]
        public long CadastroProdutos { get; set; }

        [DataMember(Name = "Rejeitados")]
        public long Rejeitados { get; set; }

        [DataMember(Name = "Contingencias")]
        public long Contingencias { get; set; }

        [DataMember(Name = "Pendentes")]
        public long Pendentes { get; set; }

        [DataMember(Name = "DivergenciasVendas")]
        public long DivergenciasVendas { get; set; }

        [DataMember(Name = "PendentesGED")]
        public long PendentesGED { get; set; }

        [DataMember(Name = "SaltosNumeracao")]
        public long SaltosNumeracao { get; set; }

        [DataMember(Name = "Processamento68")]
        public long Processamento68 { get; set; }

        [DataMember(Name = "Processamento70")]
        public long Processamento70 { get; set; }

        public static DadosNFCE RetornaDados(int empresa, string caixas, string data)
        {
            // Convert.ToDateTime parses with the current culture; a null string gives
            // DateTime.MinValue, and unparseable text throws FormatException, which nothing here
            // catches.
            PainelAnaliseNFCe PainelNFCe = new PainelAnaliseNFCe(Convert.ToDateTime(data), empresa);

            // The panel's result is returned unchanged, counters and all.
            DadosNFCE Dados = PainelNFCe.RetornaDadosNFCE(caixas, true);
                      
            return Dados;
        }
    }
}
