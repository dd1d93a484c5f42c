/*
 * Shows a Crystal report for a query the caller supplies. The caller sets the public fields before
 * showing the form, and the Load handler reads them. On load it runs queryRelatorio through
 * BaseModel.ExecutaQueryDT and picks an .rpt file by tipoRelatorio. It then binds the resulting
 * table, passes the date parameters and refreshes the viewer. When there are no rows, or anything
 * throws, it shows a message box and closes the form.
 */
using CrystalDecisions.CrystalReports.Engine;
using System;
using System.Data;
using System.Windows.Forms;
using EvneNex.Model;

namespace CydeRo.Forms
{
    public partial class RelatorioView : Form
    {
        /// <summary>
        /// SQL run when the form loads, so it must be assigned before Show or ShowDialog.
        /// </summary>
        public string queryRelatorio = "";
        /// <summary>
        /// Selects the report: "S", "A", "ST", "AT" and "Sdesc" map to RelatorioMF001 through
        /// RelatorioMF005. Any other value loads no report, shows no message and leaves the form
        /// open.
        /// </summary>
        public string tipoRelatorio = "";
        /// <summary>
        /// Passed unchanged as the string report parameter "dtInicial"; dtFinal goes to "dtFinal"
        /// the same way.
        /// </summary>
        public string dtInicial = "";
        public string dtFinal = "";
        /// <summary>
        /// Read only for the "Sdesc" report.
        /// </summary>
        public string nomeRelatorio = "";

        public RelatorioView()
        {
            InitializeComponent();

            // Hooking Load, rather than querying here, lets the caller set the fields after
            // construction.
            Load += RelatorioView_Load;
        }

        private void RelatorioView_Load(object sender, EventArgs e)
        {
            try
            {
                Activate();

                DataTable dt = new DataTable();
                dt = BaseModel.ExecutaQueryDT(queryRelatorio);

                ReportDocument reportDoc = new ReportDocument();

                // A null table or zero rows both lead to the "no data" message and closing the
                // form.
                if (dt != null && dt.Rows.Count > 0)
                {
                    if (tipoRelatorio == "S")
                    {
                        // Report files are read from a Reports folder under the executable's
                        // directory.
                        reportDoc.Load($@"{Application.StartupPath}\Reports\RelatorioMF001.rpt");
                        reportDoc.SetDataSource(dt);
                        crystalReportViewer1.ReportSource = reportDoc;
                        reportDoc.SetParameterValue("dtInicial", dtInicial);
                        reportDoc.SetParameterValue("dtFinal", dtFinal);
                        crystalReportViewer1.Refresh();
                    }
                    if (tipoRelatorio == "A")
                    {
                        reportDoc.Load($@"{Application.StartupPath}\Reports\RelatorioMF002.rpt");
                        reportDoc.SetDataSource(dt);
                        crystalReportViewer1.ReportSource = reportDoc;
                        reportDoc.SetParameterValue("dtInicial", dtInicial);
                        reportDoc.SetParameterValue("dtFinal", dtFinal);
                        crystalReportViewer1.Refresh();
                    }
                    if (tipoRelatorio == "ST")
                    {
                        reportDoc.Load($@"{Application.StartupPath}\Reports\RelatorioMF003.rpt");
                        reportDoc.SetDataSource(dt);
                        crystalReportViewer1.ReportSource = reportDoc;
                        reportDoc.SetParameterValue("dtInicial", dtInicial);
                        reportDoc.SetParameterValue("dtFinal", dtFinal);
                        crystalReportViewer1.Refresh();
                    }
                    if (tipoRelatorio == "AT")
                    {
                        reportDoc.Load($@"{Application.StartupPath}\Reports\RelatorioMF004.rpt");
                        reportDoc.SetDataSource(dt);
                        crystalReportViewer1.ReportSource = reportDoc;
                        reportDoc.SetParameterValue("dtInicial", dtInicial);
                        reportDoc.SetParameterValue("dtFinal", dtFinal);
                        crystalReportViewer1.Refresh();
                    }

                    // Same steps as the branches above, plus the extra "nomeRelatorio" parameter.
                    if (tipoRelatorio == "Sdesc")
                    {
                        reportDoc.Load($@"{Application.StartupPath}\Reports\RelatorioMF005.rpt");
                        reportDoc.SetDataSource(dt);
                        crystalReportViewer1.ReportSource = reportDoc;
                        reportDoc.SetParameterValue("dtInicial", dtInicial);
                        reportDoc.SetParameterValue("dtFinal", dtFinal);
                        reportDoc.SetParameterValue("nomeRelatorio", nomeRelatorio);
                        crystalReportViewer1.Refresh();
                    }
                }
                else
                {
                    // Close is called from inside Load, so the form ends without showing an empty
                    // viewer.
                    MessageBox.Show(this, "Não encontrado dados para este relatório!", "Relatório Integração", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    Close();
                }
            }
            catch (Exception ex)
            {
                // Erro
                MessageBox.Show(this, ex.Message, "Relatório Integração", MessageBoxButtons.OK, MessageBoxIcon.Error);
                // Errors from the query, the .rpt load or the parameters all end here: the
                // exception text is shown and the form closes.
                Close();
            }
        }
    }
}
