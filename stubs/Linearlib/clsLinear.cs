// Stand-in for the maker's COM server Linearlib.clsLinear (the ERP library behind the WMS Quebec
// and Demander file exchanges), which is not in the repo. A plain stand-in that lets those monitor
// jobs run: it keeps the last operation asked for and exchanges no files.
using System.Runtime.InteropServices;

namespace Linearlib
{
    [ProgId("Linearlib.clsLinear")]
    public class clsLinear
    {
        public string UltimaOperacao { get; private set; }

        public void Demander_Importa_VendaDAV() => UltimaOperacao = nameof(Demander_Importa_VendaDAV);
        public void ExportarWmsQuebec() => UltimaOperacao = nameof(ExportarWmsQuebec);
        public void ImportarExpedicao() => UltimaOperacao = nameof(ImportarExpedicao);
        public void ImportarRecebimento() => UltimaOperacao = nameof(ImportarRecebimento);
    }
}
