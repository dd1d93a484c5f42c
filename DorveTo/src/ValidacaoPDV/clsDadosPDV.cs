/*
 * Plain data holders that group what a point-of-sale terminal is checked against: its license, its
 * company, and its document numbering range. Alongside these sit the terminal's box, local IP and
 * disk serial, plus a flag and message for any impediment found.
 */
using System;

namespace DorveTo.ValidacaoPDV
{
    public class clsDadosPDV
    {
        public LicencaPDV licenca { get; set; }
        public EmpresaPDV empresapdv { get; set; }

        public FaixaNumeracaoPDV faixanumeracaopdv { get; set; }

        public string Caixa { get; set; }
        public string IPLocal { get; set; }
        public string SerialHD { get; set; }

        public bool Impedimento { get; set; }

        public string MensagemImpedimento { get; set; }

        /// <summary>
        /// Creating the three nested objects here means a fresh instance never has null sections,
        /// so callers can set their fields directly.
        /// </summary>
        public clsDadosPDV()
        {
            licenca = new LicencaPDV();
            empresapdv = new EmpresaPDV();
            faixanumeracaopdv = new FaixaNumeracaoPDV();
        }
    }
    public class EmpresaPDV
    {
        public Int32 Filial { get; set; }
        public string CNPJ { get; set; }
        public string CSC { get; set; }
        public Int32 idToken { get; set; }
        public Int32 Status_Emp { get; set; }
    }
    public class FaixaNumeracaoPDV
    {
        /// <summary>
        /// The numbering range is kept in 64-bit integers, and the current counters sit beside the
        /// range bounds.
        /// </summary>
        public Int64 FaixaInicio { get; set; }
        public Int64 FaixaFinal { get; set; }
        public Int32 SerieFaixa { get; set; }
        public Int64 NumeracaoAtual { get; set; }
        public Int32 Status_FxN { get; set; }
        public Int64 NumeracaoRVAtual { get; set; }
        public Int64 NumeracaoRVRetornoWS { get; set; }
    }
    public class LicencaPDV
    {
        public string Licenca { get; set; }
        public string NumeroSerieCaixa { get; set; }
        /// <summary>
        /// The license and expiry dates are held as strings, so no date parsing or checking happens
        /// in this class.
        /// </summary>
        public string Licenca_Data { get; set; }
        public string Data_Validade { get; set; }
        public Int32 Status_Lic { get; set; }

    }



}
