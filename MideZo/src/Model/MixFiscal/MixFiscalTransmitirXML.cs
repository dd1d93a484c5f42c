/*
 * Finds a branch's fiscal documents that are not yet recorded as sent, turns each into an XML
 * string, and posts them in batches of up to 300 to a remote collector. It then records each sent
 * key in a control table. Each public method covers one source: issued NF-e stored as base64 gzip,
 * NFC-e copied from a monthly table into a temporary one, or received NF-e files read from a
 * folder. Each method loads the whole query result first, then writes through a second connection.
 * Keys are inserted only after Transmitir returns, so a failed post leaves them for a later run.
 */
using MideZo.Model;
using LinearMonitorCommons.DB;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net.Http;
using System.Runtime.Serialization;
using System.Text;
using System.Xml;
using LinearMonitorCommons;

namespace MideZo.Model.MixFiscal
{
    /// <summary>
    /// Serves both as the element of a batch, holding one XML string, and as the object whose
    /// methods build and send the batches.
    /// </summary>
    public class MixFiscalTransmitirXML
    {
        /// <summary>
        /// Each batch element serializes to JSON as an object with this single xml property.
        /// </summary>
        [DataMember(Name = "xml")]
        public System.String xml { get; set; }

        /// <summary>
        /// Covers issued NF-e for filial from seven days before data up to data, inclusive at both
        /// ends as SQL between is. The left join excludes keys already in mxf_envio_xml_nfe. The
        /// query also drops rows with status C or N, rows not transmitted, and rows with an empty
        /// stored file.
        /// </summary>
        public void TransmitirXMLNFe(Int32 filial, DateTime data)
        {
            try
            {
                var xmlInserir = new List<string>();
                DateTime dataInicial = data.AddDays(-7);
                List<MixFiscalTransmitirXML> listaXMLEnvio = new List<MixFiscalTransmitirXML>();

                String SQL = $@"select fa7.nfe_chave, n.arquivoxml from nfelog n 
                inner join fa7 on fa7.fa7_num = n.fa7_num and fa7.fa7_serie = n.fa7_serie 
                and fa7.fa7_modelo = n.fa7_modelo and fa7.fa7_emis = n.fa7_emis and fa7.fa7_empresa = n.fa7_empresa 
                left join mxf_envio_xml_nfe nfe on nfe.chavenfe = fa7.nfe_chave 
                where n.fa7_empresa = {filial} and fa7.nfe_transmitida = 1 and fa7.fa7_status <> 'C' 
                and fa7.fa7_status <> 'N' 
                and n.fa7_emis between '{LinearMonitorCommons.Helper.FormataData(dataInicial)}' 
                and '{LinearMonitorCommons.Helper.FormataData(data)}' 
                and n.arquivoxml <> '' and nfe.chavenfe is null order by fa7.fa7_num";
                // conn2 feeds the reader and conn carries the deletes and inserts, so no write
                // runs on the connection the reader holds. The result is loaded into a DataTable
                // before any write.
                using (IDbConnection conn = DBHelper.ConexaoBD())
                using (IDbConnection conn2 = DBHelper.ConexaoBD())
                using (var reader = DBHelper.RecuperaReader(SQL, conn2, -1, CommandBehavior.Default))
                {
                    System.Data.DataTable dt = new System.Data.DataTable();
                    dt.Load(reader);

                    System.Data.DataSet ds = new System.Data.DataSet();
                    ds.Tables.Add(dt);
                    // The DataSet holds only the one table just loaded, so this outer loop runs
                    // once.
                    foreach (System.Data.DataTable tblDataTable in ds.Tables)
                    {
                        foreach (System.Data.DataRow dr in tblDataTable.Rows)
                        {
                            var mix = new MixFiscalTransmitirXML();
                            var chave = dr["nfe_chave"].ToString();
                            mix.xml = RecuperaXMLNFe(dr["arquivoxml"].ToString());
                            // A row whose decoded XML is empty is skipped and never recorded, so
                            // it is selected again on the next run.
                            if (mix.xml != "")
                            {
                                listaXMLEnvio.Add(mix);
                                // Each queued key pairs with the element just added, so the insert
                                // after a batch records exactly the keys sent in it.
                                xmlInserir.Add($"({chave}, now())");
                                // Removes any existing control row for the key, so the later
                                // insert leaves one row per key. Quotes are doubled to keep the
                                // SQL literal intact.
                                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("delete from mxf_envio_xml_nfe where chavenfe = '" + chave.Replace("'", "''") + "'", false, conn);
                            }
                            // The count grows by at most one per row, so checking for exactly 300
                            // flushes a batch each time it fills. For example, 650 usable rows
                            // give posts of 300 and 300 here, then 50 after the loop.
                            if (listaXMLEnvio.Count == 300)
                            {
                                Transmitir(listaXMLEnvio);
                                SQL = "insert into mxf_envio_xml_nfe values " + string.Join(", ", xmlInserir);
                                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(SQL, false, conn);
                                listaXMLEnvio.Clear();
                                xmlInserir.Clear();
                            }
                        }
                    }
                    // Sends the remainder of fewer than 300. With no usable rows, nothing is
                    // posted or inserted.
                    if (listaXMLEnvio.Count > 0)
                    {
                        Transmitir(listaXMLEnvio);
                        SQL = "insert into mxf_envio_xml_nfe values " + string.Join(", ", xmlInserir);
                        EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(SQL, false, conn);
                        listaXMLEnvio.Clear();
                        xmlInserir.Clear();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Covers NFC-e of the single day data, since dataInicial equals data. The monthly table
        /// name comes from data's two-digit month followed by its two-digit year, and nothing is
        /// done when that month's table does not exist.
        /// </summary>
        public void TransmitirXMLNFCe(Int32 filial, DateTime data)
        {
            var mixFiscalTransmitirXMLEnvio = new List<MixFiscalTransmitirXML>();
            String SQL = "";
            var tabNFCe = "";
            var chave = "";

            try
            {
                var dataInicial = data;
                string tabelaNFCe = $"cydero{data.ToString("MMyy")}_arqs";
                if (DBHelper.TabelaExistente("cydero" + data.ToString("MMyy") + "_arqs"))
                {
                    // Copies that day's rows for filial into a temporary table. Its name is kept
                    // in tabNFCe so the finally block can drop it.
                    tabNFCe = MontarWSTemp(tabelaNFCe, filial, dataInicial, data);

                    if (DBHelper.TabelaExistente(tabNFCe))
                    {
                        var xmlInserir = new List<string>();
                        // Coalesce turns a null file into an empty string, so the having clause
                        // drops both null and empty files. The left join keeps only keys absent
                        // from mxf_envio_xml_nfce, and status_arq must be 1.
                        SQL = $@"select nfce.chaveNFe, coalesce(nfce.xmlnfce, '') as xmlnfce 
                        from {tabNFCe} nfce 
                        left join mxf_envio_xml_nfce env on env.chavenfe = nfce.chaveNFe 
                        where nfce.loja = {filial} 
                        and nfce.data between '{LinearMonitorCommons.Helper.FormataData(dataInicial)}' 
                        and '{LinearMonitorCommons.Helper.FormataData(data)}' 
                        and nfce.status_arq = 1 and env.chavenfe is null 
                        having xmlnfce <> '' order by nfce.chaveNFe";
                        using (IDbConnection conn = DBHelper.ConexaoBD())
                        using (IDbConnection conn2 = DBHelper.ConexaoBD())
                        using (var reader = DBHelper.RecuperaReader(SQL, conn2, -1, CommandBehavior.Default))
                        {
                            DataTable dt = new DataTable();
                            dt.Load(reader);
                            System.Data.DataSet ds = new System.Data.DataSet();
                            ds.Tables.Add(dt);
                            foreach (System.Data.DataTable tblDataTable in ds.Tables)
                            {
                                foreach (System.Data.DataRow dr in tblDataTable.Rows)
                                {
                                    var mixFiscalTransmitirXML = new MixFiscalTransmitirXML();
                                    chave = dr["chaveNFe"].ToString();
                                    mixFiscalTransmitirXML.xml = RecuperaXMLNFCe(dr["xmlnfce"].ToString());
                                    if (mixFiscalTransmitirXML.xml != "")
                                    {
                                        mixFiscalTransmitirXMLEnvio.Add(mixFiscalTransmitirXML);
                                        xmlInserir.Add($"({chave}, now())");
                                        EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("delete from mxf_envio_xml_nfce where chavenfe = '" + chave.Replace("'", "''") + "'", false, conn);
                                    }
                                    // Same 300-row flush as in the NF-e path, but keys are
                                    // recorded in mxf_envio_xml_nfce.
                                    if (mixFiscalTransmitirXMLEnvio.Count == 300)
                                    {
                                        Transmitir(mixFiscalTransmitirXMLEnvio);
                                        SQL = "insert into mxf_envio_xml_nfce values " + string.Join(", ", xmlInserir);
                                        EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(SQL, false, conn);
                                        mixFiscalTransmitirXMLEnvio.Clear();
                                        xmlInserir.Clear();
                                    }
                                }
                            }
                            if (mixFiscalTransmitirXMLEnvio.Count > 0)
                            {
                                Transmitir(mixFiscalTransmitirXMLEnvio);
                                SQL = "insert into mxf_envio_xml_nfce values " + string.Join(", ", xmlInserir);
                                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(SQL, false, conn);
                                mixFiscalTransmitirXMLEnvio.Clear();
                                xmlInserir.Clear();
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                // Drops the temporary table whenever MontarWSTemp returned a name, even if reading
                // or sending threw.
                if (tabNFCe != "")
                    EvneNex.DB.DBHelper.ExecutaInstrucaoSQL($"drop table if exists {tabNFCe}");
            }
        }

        /// <summary>
        /// Covers received NF-e of model 55 whose entry date lies from ten days before data up to
        /// data. The XML comes from files in the folder set by the NF_e_CAMINHO_IMP_XML parameter
        /// for filial, not from the database.
        /// </summary>
        public void TransmitirXMLNFeTerceiros(Int32 filial, DateTime data)
        {
            try
            {
                List<string> xmlInserir = new List<string>();
                string tabela = "";
                DateTime dataInicial = data.AddDays(-10);
                List<MixFiscalTransmitirXML> listaXMLEnvio = new List<MixFiscalTransmitirXML>();

                string pastaXML = LinearMonitorCommons.Helper.RecuperarParametro<string>("NF_e_CAMINHO_IMP_XML", filial);

                // With no folder configured, nothing is read, sent or recorded.
                if (pastaXML == "")
                    return;

                tabela = "cmd";
                String SQL = $@"select cmd.cmd_emissao, cmd.nfe_chave from {tabela} 
                left join mxf_envio_xml_nfe_terc nfe on nfe.chavenfe = cmd.nfe_chave 
                where cmd.cmd_empresa = {filial} and cmd.cmd_modelo = '55' 
                and cmd.cmd_dtent between '{LinearMonitorCommons.Helper.FormataData(dataInicial)}' 
                and '{LinearMonitorCommons.Helper.FormataData(data)}' 
                and nfe.chavenfe is null order by cmd.nfe_chave";

                using (IDbConnection conn = DBHelper.ConexaoBD())
                using (IDbConnection conn2 = DBHelper.ConexaoBD())
                using (var reader = DBHelper.RecuperaReader(SQL, conn2, -1, CommandBehavior.Default))
                {
                    DataTable dt = new DataTable();
                    dt.Load(reader);
                    DataSet ds = new DataSet();
                    ds.Tables.Add(dt);
                    foreach (System.Data.DataTable tblDataTable in ds.Tables)
                    {
                        foreach (System.Data.DataRow dr in tblDataTable.Rows)
                        {
                            var mix = new MixFiscalTransmitirXML();
                            var chave = dr["nfe_chave"].ToString();
                            // The emission date, not the entry date, picks the year and month
                            // folders of the file. The stored value is parsed with DateTime.Parse,
                            // so it follows the current culture.
                            mix.xml = RecuperaXMLNFeTerceiros(pastaXML, chave, DateTime.Parse(dr["cmd_emissao"].ToString()));
                            // A missing file yields an empty string, so its key stays unrecorded
                            // and is retried on later runs while its entry date is still inside
                            // the window.
                            if (mix.xml != "")
                            {
                                listaXMLEnvio.Add(mix);
                                xmlInserir.Add($"({chave}, now())");
                                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("delete from mxf_envio_xml_nfe_terc where chavenfe = '" + chave.Replace("'", "''") + "'", false, conn);
                            }
                            if (listaXMLEnvio.Count == 300)
                            {
                                Transmitir(listaXMLEnvio);
                                SQL = "insert into mxf_envio_xml_nfe_terc values " + string.Join(", ", xmlInserir);
                                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(SQL, false, conn);
                                listaXMLEnvio.Clear();
                                xmlInserir.Clear();
                            }
                        }
                    }
                    if (listaXMLEnvio.Count > 0)
                    {
                        Transmitir(listaXMLEnvio);
                        SQL = "insert into mxf_envio_xml_nfe_terc values " + string.Join(", ", xmlInserir);
                        EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(SQL, false, conn);
                        listaXMLEnvio.Clear();
                        xmlInserir.Clear();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Turns a stored NF-e into XML text: base64 to bytes, then gunzip, then parse and
        /// reserialize through XmlDocument. Data that is not well-formed throws instead of being
        /// sent.
        /// </summary>
        private static string RecuperaXMLNFe(string nfeGZip)
        {
            try
            {
                var decompressedXMLBytes = Decompress(Convert.FromBase64String(nfeGZip));
                var decompressedXMLStream = new MemoryStream();
                decompressedXMLStream.Write(decompressedXMLBytes, 0, decompressedXMLBytes.Length);
                decompressedXMLStream.Position = 0;
                var xmldoc = new XmlDocument();
                xmldoc.Load(decompressedXMLStream);
                decompressedXMLStream.Close();

                return xmldoc.OuterXml;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Works like the NF-e path but without the gzip step, because this column holds base64 of
        /// the plain XML.
        /// </summary>
        private static string RecuperaXMLNFCe(string nfceBase64)
        {
            try
            {
                var decompressedXMLBytes = Convert.FromBase64String(nfceBase64);
                var decompressedXMLStream = new MemoryStream();
                decompressedXMLStream.Write(decompressedXMLBytes, 0, decompressedXMLBytes.Length);
                decompressedXMLStream.Position = 0;
                var xmldoc = new XmlDocument();
                xmldoc.Load(decompressedXMLStream);
                decompressedXMLStream.Close();

                return xmldoc.OuterXml;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Builds the path folder/yyyy/MM-monthname/key-proc-NFe.xml and returns that file's XML,
        /// or an empty string when no file exists there.
        /// </summary>
        private static string RecuperaXMLNFeTerceiros(string pastaXML, string chave, DateTime data)
        {
            try
            {
                string xml = "";
                // The month name comes from the current culture, so folder names depend on the
                // machine's language. For example, month 03 under an English culture gives
                // 03-March.
                string mes = data.ToString("MMMM", System.Globalization.CultureInfo.CurrentCulture);

                string caminho = pastaXML + "/" + data.ToString("yyyy") + "/" + data.ToString("MM") + "-" + mes + "/" + chave + "-proc-NFe.xml";
                // Every forward slash becomes a backslash, including any in the configured folder.
                caminho = caminho.Replace("/", @"\");

                if (File.Exists(caminho))
                {
                    XmlDocument xmldoc = new XmlDocument();
                    xmldoc.Load(caminho);
                    xml = xmldoc.OuterXml;
                }
                return xml;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Reads the gzip stream in 4096-byte chunks until Read returns zero, then returns all the
        /// bytes collected in memory.
        /// </summary>
        private static byte[] Decompress(byte[] gzip)
        {
            try
            {
                const System.Int32 BufferSize = 4096;

                using (var stream = new GZipStream(new MemoryStream(gzip), CompressionMode.Decompress))
                {
                    byte[] buffer = new byte[BufferSize];

                    using (MemoryStream memory = new MemoryStream())
                    {
                        int count = 0;
                        do
                        {
                            count = stream.Read(buffer, 0, BufferSize);
                            if (count > 0)
                            {
                                memory.Write(buffer, 0, count);
                            }
                        }
                        while (count > 0);
                        return memory.ToArray();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Posts the whole batch as a single JSON array and blocks until the response arrives. Only
        /// an exception keeps the caller from recording the batch; a response with an error status
        /// throws, so it does not count as sent.
        /// </summary>
        public static void Transmitir(List<MixFiscalTransmitirXML> xmlEnvio)
        {
            try
            {
                // Each element becomes an object with one xml member, so the body is a JSON array
                // of these objects.
                var xmlJson = JsonConvert.SerializeObject(xmlEnvio);
                StringContent content = new StringContent(xmlJson, Encoding.UTF8, "application/json");

                // The host comes from the MIXFISCAL_HOST environment variable when it is set,
                // otherwise from a fixed default. The path is the same either way.
                String url = $"http://{Environment.GetEnvironmentVariable("MIXFISCAL_HOST") ?? "integracao.mixfiscal.com.br"}/v1/coletor/xml";

                HttpClient httpClient = new HttpClient();
                var response = httpClient.PostAsync(url, content).Result;
                response.EnsureSuccessStatusCode();
            }
            catch (Exception ex)
            {
                // Logs the failure with this method's identity before rethrowing. The calling
                // method then aborts before inserting the batch's keys.
                EvneNex.DB.DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
                throw ex;
            }
        }

        /// <summary>
        /// Creates a temporary table with the same structure as sTabNFCe and fills it with rows for
        /// filial whose data lies between dataInicial and dataFinal. It returns the new name, and
        /// the caller must drop that table.
        /// </summary>
        private static string MontarWSTemp(string sTabNFCe, Int32 filial, DateTime dataInicial, DateTime dataFinal)
        {
            try
            {
                var tabela = DBHelper.RetornaNomeTabelaTemporaria("mix_arqs");
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("create table  " + tabela + " like " + sTabNFCe, false);

                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL($@"insert into {tabela} select * from {sTabNFCe} l where 
                        l.data between '{LinearMonitorCommons.Helper.FormataData(dataInicial)}' 
                        and '{LinearMonitorCommons.Helper.FormataData(dataFinal)}' and loja = {filial}", false);
                return tabela;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }
}
