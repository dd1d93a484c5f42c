// Stand-in for the Crystal Reports runtime (Windows-only, not served here): only the members the
// panel's RelatorioView calls. It keeps the report's file, data and parameters; it renders nothing.
using System.Collections.Generic;
using System.Windows.Forms;

namespace CrystalDecisions.CrystalReports.Engine
{
    public class ReportDocument : System.ComponentModel.Component
    {
        public string FileName { get; private set; }
        public object DataSource { get; private set; }
        public Dictionary<string, object> Parametros { get; } = new Dictionary<string, object>();
        public virtual void Load(string filename) { FileName = filename; }
        public void SetDataSource(object dataSet) { DataSource = dataSet; }
        public void SetParameterValue(string name, object val) { Parametros[name] = val; }
    }

    public class ReportClass : ReportDocument { }
}

namespace CrystalDecisions.Windows.Forms
{
    public enum ToolPanelViewType { None, GroupTree, ParameterPanel }

    public class CrystalReportViewer : Control
    {
        public int ActiveViewIndex { get; set; }
        public BorderStyle BorderStyle { get; set; }
        public ToolPanelViewType ToolPanelView { get; set; }
        public object ReportSource { get; set; }
    }
}
