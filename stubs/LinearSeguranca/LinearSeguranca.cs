// Stand-in for the maker's COM server LinearSeguranca.clsInicializa (the daily "Senha Linear"
// password, a licence check). It cannot be had here, so it always refuses: the password it answers
// is a new random value each time, told to no one, so no typed password matches it (an error here
// would be caught by the callers and taken as an empty password).
using System;
using System.Runtime.InteropServices;

namespace LinearSeguranca
{
    [ComVisible(true)]
    [ProgId("LinearSeguranca.clsInicializa")]
    public class clsInicializa
    {
        public clsLicenca Licenca { get; } = new clsLicenca();

        public string SenhaLinear(clsLicenca licenca, DateTime data)
        {
            return licenca.SenhaLinear(data);
        }
    }

    [ComVisible(true)]
    public class clsLicenca
    {
        public string SenhaLinear(DateTime data)
        {
            return Guid.NewGuid().ToString("N");
        }
    }
}
