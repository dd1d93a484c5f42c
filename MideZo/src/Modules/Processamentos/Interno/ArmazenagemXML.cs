/*
 * Job marked Obsolete whose Liberado reports false and whose Id, Descricao and Grupo throw
 * NotSupportedException. Processar first loads every *.xml file in the directory from
 * DiretorioXMLs, wrapping each in a one-document DocumentoXMList, and deletes it when Transmitir
 * returns true. It then does the same for the file names LogXML.ListaXMLs returns for the erro
 * subfolder. For those, a successful transmission also deletes the LogXML entry keyed by the file
 * name. Any exception propagates to the caller and stops the remaining files.
 */
using MideZo.Core.Modules.Processamentos;
using MideZo.Model;
using MideZo.Modules.Tarefas;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;

namespace MideZo.Modules.Processamentos.Interno
{
    [Obsolete]
    public class ArmazenagemXML : BaseProcessamento
    {
        /// <summary>
        /// Returns false on every call.
        /// </summary>
        public override bool Liberado()
        {
            return false;
        }

        public override bool Processar()
        {
            try
            {
                foreach (var d in MontarDocumentos(DiretorioXMLs()))
                    if (d.Transmitir())
                        d.Excluir();

                // Reading documentos[0] works because MontarDocumentos builds each list from
                // exactly one DocumentoXML.
                foreach (var d in MontarDocumentos(XMLsComErro()))
                {
                    if (d.Transmitir())
                    {
                        d.Excluir();
                        var l = new LogXML(d.documentos[0].NomeArquivo);
                        l.Excluir();
                    }
                }
                return true;
            }
            catch
            {
                throw;
            }
        }

        private string DiretorioXMLs()
        {
            try
            {
                return @"D:\xmls";
            }
            catch (Exception)
            {
                throw;
            }
        }

        private string DiretorioXMLsComErro()
        {
            try
            {
                // The error folder is the erro subdirectory under the main XML directory.
                return DiretorioXMLs() + @"\erro";
            }
            catch (Exception)
            {
                throw;
            }
        }

        private List<string> XMLsComErro()
        {
            try
            {
                return LogXML.ListaXMLs(DiretorioXMLsComErro());
            }
            catch (Exception)
            {
                throw;
            }
        }

        private List<DocumentoXMList> MontarDocumentos(string path)
        {
            try
            {
                // EnumerateFiles with only a pattern searches the top directory alone, not
                // subfolders. It throws DirectoryNotFoundException if the folder does not exist.
                return MontarDocumentos(Directory.EnumerateFiles(path, "*.xml"));
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// A name from the error log may point to a file that is gone. Such missing files are
        /// recorded as a LogXML entry with code 600 and skipped rather than throwing.
        /// </summary>
        private List<DocumentoXMList> MontarDocumentos(IEnumerable<string> arquivos)
        {
            XmlDocument xmlFile = null;
            List<DocumentoXMList> lDocumentoXMList = new List<DocumentoXMList>();

            try
            {
                foreach (var XML in arquivos)
                {
                    if (File.Exists(XML))
                    {
                        xmlFile = new XmlDocument();
                        // With no resolver, Load does not fetch external resources referenced by
                        // the document.
                        xmlFile.XmlResolver = null;
                        xmlFile.Load(XML);
                        XmlNodeList infList = xmlFile.GetElementsByTagName("infNFe");
                        // The key stays empty when the file has no infNFe element. When there are
                        // several, only the first one's Id is used.
                        string sKey = "";

                        if (infList.Count > 0)
                        {
                            sKey = infList[0].Attributes["Id"].Value;
                        }

                        // Stores the file name and directory separately, so later steps can locate
                        // the file and the log entry can use the bare name.
                        DocumentoXML dxr = new DocumentoXML(sKey, xmlFile.InnerXml, Path.GetFileName(XML), Path.GetDirectoryName(XML));
                        DocumentoXMList dxl = new DocumentoXMList(dxr);

                        lDocumentoXMList.Add(dxl);
                    }
                    else
                    {
                        var l = new LogXML();
                        l.CodigoErro = 600;
                        l.DataUltimaTransmissao = DateTime.Now;
                        l.Mensagem = "Arquivo não encontrado no diretório de XMLs";
                        l.XML = Path.GetFileName(XML);
                        l.Gravar();
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }

            return lDocumentoXMList;
        }

        /// <summary>
        /// Like Descricao and Grupo, this throws NotSupportedException whenever it is called.
        /// </summary>
        public override int Id()
        {
            throw new NotSupportedException();
        }

        public override string Descricao()
        {
            throw new NotSupportedException();
        }

        public override LinearMonitorCommons.Model.GrupoProcessamento Grupo()
        {
            throw new NotSupportedException();
        }
    }
}
