// Stand-in for the maker's COM server LinearSeguranca.clsInicializa (the daily "Senha Linear"
// password, a licence check). It cannot be had here, so it always refuses: no password is given.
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
            throw new UnauthorizedAccessException("Senha Linear indisponível: licença não validada.");
        }
    }
}
