/*
 * Shows a wait overlay inside a form and asks the WsNFCe service to process pending documents.
 * MensagemAguarde disables the form's controls and embeds a FrmAguarde panel, centred, with a
 * progress bar when a maximum is given. MensagemAguardeClose only sets the shared FecharAguarde
 * flag. ProcessarPendentesGED runs Processar_GED_inutSemAssinatura for one branch or for each
 * active company, then calls WsProcessarPendentes. That method and WsVerificarPendenteChave build
 * a fixed parameter dictionary, pass it to processarConsutlasSG, and turn any exception into
 * false.
 */
using System;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Schema;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Data;
using System.Data.SqlClient;
using EvneNex.Model;
using TaltaBex;
using Newtonsoft.Json;
using System.Net.Http;
using LinearEstruturaXML;
namespace CydeRo.Model
{
    public partial class clsGeralPainel
    {
        public static void MensagemAguarde(Form Tela, string Mensagem, int MaxValuePgr = 0)
        {
            // Only direct children of Tela are visited, so nested controls are disabled through
            // their parent.
            foreach (Control item in Tela.Controls)
            {
                if (item.Name != "FrmAguarde")
                    item.Enabled = false;
            }
            // Clears any true left by an earlier MensagemAguardeClose before the new overlay is
            // created.
            FecharAguarde = false;
            FrmWait = new FrmAguarde(Mensagem);
            FrmWait.Visible = false;
            // With TopLevel false the form can be added as a child control and is drawn inside
            // Tela's client area.
            FrmWait.TopLevel = false;
            Tela.Controls.Add(FrmWait);
            FrmWait.FrmPainel = Tela;
            var screenForm = Screen.FromControl(Tela);
            // Example: a client area 800 wide and an overlay 300 wide give X = 250. If the overlay
            // is wider than the client area, Math.Max clamps the position to 0 so its top-left
            // corner stays visible.
            var centreX = (Tela.ClientSize.Width - FrmWait.Width) / 2;
            var centreY = (Tela.ClientSize.Height - FrmWait.Height) / 2;
            FrmWait.Location = new System.Drawing.Point(Math.Max(centreX, 0), Math.Max(centreY, 0));
            FrmWait.Visible = true;
            FrmWait.BringToFront();
            FrmWait.BringToFront();
            // A value above 0 shows the progress bar and count label and stores the maximum in
            // MaxFiles. Zero or a negative value hides both.
            if (MaxValuePgr > 0)
            {
                FrmWait.PgrWait.Visible = true;
                FrmWait.PgrWait.Maximum = MaxValuePgr;
                FrmWait.lblQtd.Visible = true;
                FrmWait.MaxFiles = MaxValuePgr;
            }
            else
            {
                FrmWait.lblQtd.Visible = false;
                FrmWait.PgrWait.Visible = false;
            }
            FrmWait.Show();
        }
        /// <summary>Fecha o aviso aberto por MensagemAguarde.</summary>
        public static void MensagemAguardeClose()
        {
            // Nothing here hides or removes FrmWait, so the overlay closes only when code that
            // reads FecharAguarde reacts to it.
            FecharAguarde = true;
        }

        /// <summary>
        /// XmlDocument.Load(string) reads from the path or URI given in xml rather than parsing it
        /// as markup. An XmlException yields an empty string, while other exceptions such as a
        /// missing file propagate.
        /// </summary>
        public static string FormatXML(string xml)
        {
            string result = "";

            MemoryStream mStream = new MemoryStream();
            XmlTextWriter writer = new XmlTextWriter(mStream, Encoding.Unicode);
            XmlDocument document = new XmlDocument();
            document.XmlResolver = null;

            try
            {
                // Load the XmlDocument with the XML.
                document.Load(xml);

                writer.Formatting = System.Xml.Formatting.Indented;
               
                // Write the XML into a formatting XmlTextWriter
                document.WriteContentTo(writer);
                writer.Flush();
                mStream.Flush();

                // Have to rewind the MemoryStream in order to read
                // its contents.
                mStream.Position = 0;

                // Read MemoryStream contents into a StreamReader.
                StreamReader sReader = new StreamReader(mStream);

                // Extract the text from the StreamReader.
                string FormattedXML = sReader.ReadToEnd();

                result = FormattedXML;
            }
            catch (XmlException)
            { }

            mStream.Close();
            writer.Close();

            return result;
        }
        public static bool ProcessarPendentesGED(ref object retorno, ref object retWS, DateTime data, int Filial = 0)
        {
            // Month and two-digit year, for example March 2024 gives "wslinear0324_arqs".
            string sArquivoData = "wslinear" + data.ToString("MMyy") + "_arqs";
            try
            {
                // Branch 0 means every company in empresa with emp_ativa = 1, with a one-second
                // pause after each one. Any exception from the query, the parse or the processing
                // is swallowed, and the service call below still runs.
                if (Filial == 0)
                {
                    string sql ="select emp_codigo from empresa where emp_ativa = 1";
                    DataTable dt = BaseModel.ExecutaQueryDT(sql);
                    foreach (DataRow row in dt.Rows)
                    {
                        Processar_GED_inutSemAssinatura(sArquivoData, int.Parse( row["emp_codigo"].ToString()));
                        System.Threading.Thread.Sleep(1000);
                    }                    
                }
                else
                    Processar_GED_inutSemAssinatura(sArquivoData, Filial);
                System.Threading.Thread.Sleep(1000);
            }
            catch
            { }
            try
            {
                // Filial is not forwarded, so WsProcessarPendentes sends Loja "0" for this type.
                // The date is sent as yyyy-MM-dd.
                return WsProcessarPendentes(ref retorno, ref retWS, "XML_PROCESSAR_PEND_GED", data.ToString("yyyy-MM-dd"));
            }
            catch
            {
                return false;
            }

        }
        public static bool WsProcessarPendentes(ref object retorno, ref object retWS, string TipoArquivo, string strData = "", int Filial = 0)
        {
            // Branch 0 becomes 1 for every other type, while the GED type keeps 0.
            if (Filial == 0 && TipoArquivo != "XML_PROCESSAR_PEND_GED")
            {
                Filial = 1;
            }

            try
            {
                Dictionary<string, string> parametros = new Dictionary<string, string>();

                parametros.Add("XMLEnvio", "");
                parametros.Add("Caixa", "000");
                parametros.Add("Loja", Filial.ToString());
                parametros.Add("XMLTagLinear", "");
                parametros.Add("TipoArquivo", TipoArquivo);
                parametros.Add("ChaveNFCe", "");
                parametros.Add("SerieNFCe", "");
                parametros.Add("Ano", "");
                parametros.Add("NumINI", "");
                parametros.Add("NumFIM", "");
                parametros.Add("MotivoInut", "");
                parametros.Add("ValidaEmp", "1");
                parametros.Add("strData", strData);
                // True only means processarConsutlasSG did not throw. Results come back through
                // retorno and retWS.
                processarConsutlasSG(parametros, ref retorno, ref retWS, "WsNFCe");
                return true;
            }
            catch (Exception ex)
            {
                return false;
            }
        }
        public static bool WsVerificarPendenteChave(int nCaixa, int nLojaNFCe, int iSerieNFCe, long lNumNFCe, string StrChaveNFe, long RV, string dtData, double idregistro, int tipoArq = 3)
        {
            try
            {
                Dictionary<string, string> parametros = new Dictionary<string, string>();
                // These are locals, so whatever the service returns through them is discarded and
                // the caller gets only true or false.
                object retorno = null;
                object retWS = null;
                parametros.Add("XMLEnvio", "");
                parametros.Add("Caixa", nCaixa.ToString());
                parametros.Add("Loja", nLojaNFCe.ToString());
                parametros.Add("XMLTagLinear", "");
                parametros.Add("TipoArquivo", "XML_PEND_CHAVE");
                parametros.Add("ChaveNFCe", StrChaveNFe);
                parametros.Add("ProtocoloNFCe", "");
                parametros.Add("SerieNFCe", iSerieNFCe.ToString());
                parametros.Add("Ano", "");
                parametros.Add("NumINI", lNumNFCe.ToString());
                parametros.Add("NumFIM", "");
                parametros.Add("MotivoInut", "");
                parametros.Add("iTipoArq", tipoArq.ToString());
                parametros.Add("RV", RV.ToString());
                // The strData key is added only when dtData parses as a date, so otherwise it is
                // absent from the request rather than sent empty.
                if (EvneNex.Util.IsDate(dtData))
                    parametros.Add("strData", Convert.ToDateTime(dtData).ToString("yyyy-MM-dd"));
                parametros.Add("idregistro", idregistro.ToString());
                processarConsutlasSG(parametros, ref retorno, ref retWS, "WsNFCe");
                return true;

            }
            catch (Exception ex)
            {
                return false;
            }

        }

    }
}
