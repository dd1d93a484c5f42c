/*
 * clsDadosDest holds one party's details as public fields: document ids, name, address,
 * municipality and country codes, phones, registration numbers, e-mail and an observation.
 */
namespace EvneNex.Model
{
    public class clsDadosDest
    {
        public string sCPFCNPJ = "";
        public string idEstrangeiro = "";
        public string sNomeRazao = "";
        public string sLogradouro = "";
        public string sNumero = "";
        public string sComplemento = "";
        public string sBairro = "";
        public string sNomeMunic = "";
        public string sSiglaUF = "";
        public string sCEP = "";
        /// <summary>
        /// dCodMunIBGE and iIndIEDest have no initializer, so they default to 0, while every string
        /// field starts as "".
        /// </summary>
        public double dCodMunIBGE;
        public string sCodPaisIBGE = "";
        public string sNomePais = "";
        public string sTelefone = "";
        public string sCelular = "";
        public string sInscrEstadual = "";
        public string sISUFRAMA = "";
        public string sInscrMunic = "";
        public string sEmail = "";
        public string sObservacao = "";
        public int iIndIEDest;
    }
}
