/*
 * Builds a WSRow from an XML return. The public entry deserializes the text through SerializarXML,
 * which receives the string and document by reference, then passes the dynamic result to a
 * dispatcher that picks a builder by file type. Errors during deserialization reach the caller,
 * while errors inside the builders come back as null.
 */
using GalnoNor;
using System;
using System.ComponentModel.DataAnnotations;
using System.Linq.Expressions;
using System.Xml;
using EvneNex.Model;
namespace EvneNex
{
    public static partial class Util
    {
        /// <summary>
        /// A null result means deserialization yielded nothing, the type has no builder, or a
        /// builder threw.
        /// </summary>
        public static WSRow RetornarWSRowXML(TipoArquivo _tipoArquivo, int _loja, int _caixa, ref string _strRetXML, ref XmlDocument _xmlDoc)
        {
            try
            {
                dynamic objXML = SerializarXML(_tipoArquivo, ref _strRetXML, ref _xmlDoc);
                if (objXML == null)
                    return null;

                return RetornarWSRowObj(_tipoArquivo, _loja, _caixa, objXML, _strRetXML, _xmlDoc);
            }
            catch(Exception)
            {
                // A bare throw keeps the original stack trace.
                throw;
            }
        }

        private static WSRow RetornarWSRowObj(TipoArquivo _tipoArquivo, int _loja, int _caixa, dynamic _obj, string _strRetXML, XmlDocument _xmlDoc)
        {
            try
            {
                if (_obj == null)
                    return null;

                // Only Autorizacao, Cancelamento and Inutilizacao have builders, and any other
                // type gives null.
                switch (_tipoArquivo)
                {
                    case TipoArquivo.Autorizacao:
                        {
                            return RetornarWSRowObj_Autorizacao(_loja, _caixa, _obj, _strRetXML, _xmlDoc);
                        }
                    case TipoArquivo.Cancelamento:
                        return RetornarWSRowObj_Cancelamento(_loja, _caixa, _obj, _strRetXML, _xmlDoc);
                    case TipoArquivo.Inutilizacao:
                        return RetornarWSRowObj_Inutilizacao(_loja, _caixa, _obj, _strRetXML, _xmlDoc);
                    default:
                        return null;
                }
            }
            catch (Exception)
            {
                // Callers cannot tell a failed build from an unsupported type, since both return
                // null.
                return null;
            }
        }
    }
}
