using CrystalDecisions.CrystalReports.Engine;

namespace CydeRo.Reports
{
    // Relatórios tipados da integração MercaFacil; o leiaute está em Reports\RelatorioMF00n.rpt.
    public class RelatorioMF001 : ReportClass { }
    public class RelatorioMF002 : ReportClass { }
    public class RelatorioMF003 : ReportClass { }
    public class RelatorioMF004 : ReportClass { }
}
