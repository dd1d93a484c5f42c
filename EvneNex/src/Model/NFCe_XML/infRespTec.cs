/*
 * Maps the infRespTec XML group and loads its values from the database so they can be inserted
 * into an NFCe document. infRespTec is the shape that gets serialized, while clsInfRespTecnico
 * holds one database row. Each LocalizarRegistro overload builds a query by state; one reads the
 * state from the empresa table for a Filial and the other takes it directly. LocalizarPorQuery
 * opens the connection, and ConstruirRespTecnico maps the first row. AnalisarXML then uses a
 * loaded instance to append the group to a note's XML, depending on a branch parameter. Serializar
 * turns any object into an XmlDocument.
 */
using System;
using System.Data;
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Xml;
using System.Xml.Serialization;
using VelleTo;
using EvneNex.DB;
using EvneNex.Extensions;

namespace EvneNex.Model.NFCe_XML
{
    /// <summary>
    /// The property names become the element names. XmlSerializer leaves out string properties that
    /// are null, so unset fields produce no element.
    /// </summary>
    [XmlRoot(ElementName = "infRespTec", DataType = "string")]
    public class infRespTec
    {
        public string CNPJ { get; set; }

        public string xContato { get; set; }

        public string email { get; set; }

        public string fone { get; set; }

        public string idCSRT { get; set; }

        public string hashCSRT { get; set; }
    }

    /// <summary>
    /// Database-backed counterpart of infRespTec. Here idCSRT is an int, and it is converted to a
    /// string when copied into the XML object.
    /// </summary>
    public class clsInfRespTecnico : BaseModel
    {
        public long ID { get; set; }

        public int Filial { get; set; }

        public string CNPJ { get; set; }

        public string xContato { get; set; }

        public string Email { get; set; }

        public string fone { get; set; }

        public int idCSRT { get; set; }

        public string CSRT { get; set; }

        /// <summary>
        /// Reads the branch's state from empresa and then loads the record for that state. A null
        /// state becomes an empty string, and single quotes are doubled before the value goes into
        /// the SQL literal. Any exception gives null.
        /// </summary>
        public static clsInfRespTecnico LocalizarRegistro(int Filial)
        {
            try
            {
                string UF = DBHelper.LerNome("empresa", "emp_codigo = " + Filial.ToString(), "emp_uf", "C", "", "", null);
                return clsInfRespTecnico.LocalizarPorQuery("select * from RESP_TECNICO_NFE_NFCE where uf = '" + (UF ?? "").Replace("'", "''") + "'");
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Does the same lookup with the state passed in directly. The default empty string matches
        /// only rows whose uf is empty.
        /// </summary>
        public static clsInfRespTecnico LocalizarRegistro(string Str_UF = "")
        {
            try
            {
                return clsInfRespTecnico.LocalizarPorQuery("select * from RESP_TECNICO_NFE_NFCE where uf = '" + (Str_UF ?? "").Replace("'", "''") + "'");
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Returns null if opening the connection or running the query throws. Otherwise it returns
        /// whatever ConstruirRespTecnico produced, which is itself null when mapping fails.
        /// </summary>
        public static clsInfRespTecnico LocalizarPorQuery(string query)
        {
            clsInfRespTecnico _entity = new clsInfRespTecnico();
            try
            {
                using (IDbConnection cnn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(query, cnn, -1, CommandBehavior.Default))
                        _entity = clsInfRespTecnico.ConstruirRespTecnico(reader);
                }
            }
            catch
            {
                return null;
            }
            return _entity;
        }

        private static clsInfRespTecnico ConstruirRespTecnico(IDataReader reader)
        {
            try
            {
                clsInfRespTecnico clsInfRespTecnico = new clsInfRespTecnico();
                // Only the first row is read. With no rows, the returned instance keeps its
                // defaults: null strings and zero numbers.
                if (reader.Read())
                {
                    // GetInt32 and GetString throw on a database null or a mismatched column type.
                    // That sends control to the catch, so the whole result becomes null.
                    clsInfRespTecnico.ID = reader.GetInt32(reader.GetOrdinal("id"));
                    clsInfRespTecnico.CNPJ = reader.GetString(reader.GetOrdinal("CNPJ"));
                    clsInfRespTecnico.Filial = reader.GetInt32(reader.GetOrdinal("Filial"));
                    clsInfRespTecnico.xContato = reader.GetString(reader.GetOrdinal("XCONTATO"));
                    clsInfRespTecnico.fone = reader.GetString(reader.GetOrdinal("FONE"));
                    clsInfRespTecnico.Email = reader.GetString(reader.GetOrdinal("EMAIL"));
                    clsInfRespTecnico.idCSRT = reader.GetInt32(reader.GetOrdinal("IDCSRT"));
                    clsInfRespTecnico.CSRT = reader.GetString(reader.GetOrdinal("CSRT"));
                    clsInfRespTecnico.AlimentaValoresCorrentes(reader);
                }
                return clsInfRespTecnico;
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod(), null);
                Util.CriarLog("Erro: " + ex.Message, "clsInfRespTecnico", "ContruirWsLinearArqs", false, true, false, false, TipoLog.WSlinear);
                return null;
            }
        }

        /// <summary>
        /// Returns the original text if the XML already has a non-empty infRespTec group. It
        /// returns the XML with a group appended when the parameter is 1 or 2 and CNPJ or xContato
        /// is set. It returns an empty string when nothing applies, and the reparsed input on
        /// error.
        /// </summary>
        public string AnalisarXML(string StrXML, int Filial)
        {
            XmlDocument xml = new XmlDocument();
            try
            {
                string NumNFe = "";
                // The branch's environment parameter configures the SefazService. Within this
                // method, only GerarHashCSRT is used from it.
                clsNFCe clsNFCe = new clsNFCe(new EvneNex.Services.SefazService(Convert.ToInt16(DBHelper.LerParametro("PDV_NFCE_TIPO_AMBIENTE", true, Filial)), (int)CodigoModelo.NFCe));
                infRespTec objeto = new infRespTec();

                string Txt_inRespTec = "";

                xml.LoadXml(StrXML);
                xml.InnerXml = Util.RemoveXMLDeclaration(xml.InnerXml);
                try
                {
                    // Takes the first attribute of the first child of the first NFe element and
                    // drops its first three characters; this value feeds the CSRT hash. If this
                    // lookup throws, the infRespTec lookup is skipped and the group is treated as
                    // absent.
                    NumNFe = xml.GetElementsByTagName("NFe").Item(0).ChildNodes[0].Attributes.Item(0).InnerText.Substring(3);
                    Txt_inRespTec = xml.GetElementsByTagName(nameof(infRespTec)).Item(0).InnerXml;
                    // A non-empty existing group means the caller gets StrXML back unchanged.
                    if (Txt_inRespTec != "")
                        Txt_inRespTec = StrXML;
                }
                catch (Exception)
                {
                    Txt_inRespTec = "";
                }
                var parametroAuditoria = Convert.ToInt32(DBHelper.LerParametro("PDV_NFCE_NF_E_RESP_TECNICO", true, Filial));
                // Values 1 and 2 both add the group, but only 1 also adds idCSRT and hashCSRT.
                if (parametroAuditoria == 1 || parametroAuditoria == 2)
                {
                    if (Txt_inRespTec == "")
                    {
                        // When neither CNPJ nor xContato is loaded, for example because no row
                        // matched, an empty string is returned.
                        if (CNPJ == null && xContato == null)
                            return Txt_inRespTec;
                        objeto.CNPJ = CNPJ;
                        objeto.xContato = xContato;
                        objeto.email = Email;
                        objeto.fone = fone;
                        if (parametroAuditoria == 1)
                        {
                            // An int's string form is never empty, so this test amounts to idCSRT
                            // being non-zero plus CSRT being non-blank. A null CSRT throws here
                            // and lands in the outer catch.
                            if (idCSRT.ToString().Trim() != "" && idCSRT.ToString().Trim() != "0" && CSRT.Trim() != "")
                            {
                                objeto.idCSRT = idCSRT.ToString();
                                objeto.hashCSRT = clsNFCe.GerarHashCSRT(CSRT, NumNFe);
                            }
                        }
                        XmlDocumentFragment newElement = xml.CreateDocumentFragment();
                        // The XML declaration is stripped so the serialized group can be parsed as
                        // fragment content.
                        newElement.InnerXml = Util.RemoveXMLDeclaration(clsInfRespTecnico.Serializar(objeto, null).InnerXml);
                        // The group becomes the last child of the document element's first child.
                        xml.DocumentElement.FirstChild.AppendChild(newElement);
                        Txt_inRespTec = xml.InnerXml;
                    }
                }
                return Txt_inRespTec;
            }
            catch (Exception ex)
            {
                // On failure the input is reparsed and its InnerXml returned. If StrXML itself is
                // not well-formed, this reload throws out of the method.
                xml.LoadXml(StrXML);
                Util.CriarLog("Erro: " + ex.Message + "\n\r" + ex.StackTrace, "WsNFCe", "AnalisarXML", false, false, false, false, TipoLog.WSlinear);
                return xml.InnerXml;
            }
        }

        /// <summary>
        /// Serializes any object with XmlSerializer into a new XmlDocument. The default namespace
        /// is strUrl, or the NF-e namespace URI below when strUrl is null.
        /// </summary>
        public static XmlDocument Serializar(object objectToSerialize, string strUrl = null)
        {
            XmlSerializerNamespaces _ns = new XmlSerializerNamespaces();
            if (strUrl == null)
                strUrl = "http://www.portalfiscal.inf.br/nfe";
            // A single empty-prefix entry also stops XmlSerializer from emitting its default xsi
            // and xsd declarations.
            _ns.Add("", strUrl);
            Stream stream = new MemoryStream();
            XmlDocument XmlDoc = new XmlDocument();
            XmlWriter xmlWriter = XmlWriter.Create(stream);
            XmlSerializer xmlSerializer = new XmlSerializer(objectToSerialize.GetType());
            xmlSerializer.Serialize(xmlWriter, RuntimeHelpers.GetObjectValue(objectToSerialize), _ns);
            xmlWriter.Flush();
            stream.Flush();
            // The writer is flushed first so its buffered output reaches the stream. Rewinding
            // then lets Load read from the beginning.
            stream.Position = 0L;
            XmlDoc.Load(stream);
            return XmlDoc;
        }
    }
}
