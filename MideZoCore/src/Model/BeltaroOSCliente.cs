/*
 * Holds a customer's licence data fetched as JSON from a web service by CNPJ. It also maps the
 * system type, NF-e flag and read-only flag into a single system code.
 */
using System;
using System.Runtime.Serialization;
using MideZo.Core.Modules.Tarefas;
using LinearMonitorCommons.Model;

namespace MideZo.Core.Model
{
    [DataContract] 
    class BeltaroOSCliente
    {
        [DataMember(Name = "cg1_diaslic")] public int DiasLicenca { get; set; }
        [DataMember(Name = "license_available")] public bool LicencaDisponivel { get; set; }
        [DataMember(Name = "tiposglinx")] public byte TipoSistema { get; set; }
        [DataMember(Name = "cg1_nfe")] public byte CG1NFe { get; set; }
        [DataMember(Name = "cg1_licenca_somente_leitura")] public bool LicencaSomenteLeitura { get; set; }
        [DataMember(Name = "current_datetime")] public string CurrentDatetime { get; set; }
        /// <summary>
        /// Parsed on every read with DateTime.Parse and the current culture; a null or unparsable
        /// value throws.
        /// </summary>
        [IgnoreDataMember] public DateTime DataAtual => DateTime.Parse(CurrentDatetime);

        public static BeltaroOSCliente LocalizarWebService(string cnpj)
        {
            try
            {
                // The CNPJ fills the placeholder in the licence URI template through
                // string.Format.
                string licencaUri = string.Format(ApiURL.LicenseCustomerInfoUri(), cnpj);
                string jSon = HttpRequest.Get(licencaUri);
                BeltaroOSCliente beltaroOSCliente = BaseModel.DeserializeJSon<BeltaroOSCliente>(jSon);
                return beltaroOSCliente;
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// A read-only licence gives 7 whatever the other fields hold; otherwise (TipoSistema,
        /// CG1NFe) maps (0,0) to 1, (0,1) to 4, (1,0) to 2 and (1,1) to 5, and any other pair, such
        /// as TipoSistema 2, gives 0.
        /// </summary>
        public Byte TipoSistemaFormatado()
        {
            if (LicencaSomenteLeitura)
            {
                return 7;
            }
            
            if (TipoSistema == 0 && CG1NFe == 0)
            {
                return 1;
            }
            
            if (TipoSistema == 0 && CG1NFe == 1)
            {
                return 4;
            }

            if (TipoSistema == 1 && CG1NFe == 0)
            {
                return 2;
            }

            if (TipoSistema == 1 && CG1NFe == 1)
            {
                return 5;
            }
            return 0;
        }
    }
}
