// Stand-in for the maker's COM server LinearInfra.mGlobal (the ERP's global settings object), which
// is not in the repo. A plain stand-in: it keeps the application path it is given.
using System.Runtime.InteropServices;

namespace LinearInfra
{
    [ProgId("LinearInfra.mGlobal")]
    public class mGlobal
    {
        public string NomeVariavel { get; set; }
    }
}
