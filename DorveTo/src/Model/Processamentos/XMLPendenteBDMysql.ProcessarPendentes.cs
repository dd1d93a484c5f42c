/*
 * Records XML files that arrived while no server reply was available. Each of the two methods
 * fills the shared CydeRoArqs record, passed by reference, with fixed pending values for its case.
 * It then hands the record to GravarWSArqs together with a type code: "02" for a cancellation
 * event and "00" for an authorization. A false result from GravarWSArqs is returned to the caller,
 * and any exception is rethrown unchanged.
 */
using System;
using CydeRo.Entities;
using EvneNex.Model;
using System.IO;
using System.Xml;
using TaltaBex;

namespace DorveTo.Model.Processamentos
{
    public static partial class XMLPendenteBDMysql
    {
        #region Arquivo de Pendencia

        /// <summary>
        /// Handles a pending cancellation, marking it with type 4 and status 6, which differ from
        /// the authorization path's values.
        /// </summary>
        private static bool Processar_CancelamentoPendente(string _strXML, XmlDocument _xmlDoc, dynamic _objXML, FileInfo _arquivo, ref CydeRoArqs _wsArqs, ref string _erros)
        {
            try
            {
                ProcessamentosNFCe _processamento = new TaltaBex.ProcessamentosNFCe();
                var _tipoCanc = "02"; //Pendencia = 4, 6 evento cancel
                
                _wsArqs.NomeArq = _arquivo.Name;
                _wsArqs.Tipo_Arq = 4;
                _wsArqs.Info_Arq = "Arquivo recebido em pendência";
                _wsArqs.Status_Arq = 6;
                _wsArqs.WsCstat = 9005; //Status de pendencia
                _wsArqs.WsxMotivo = "Arquivo gerado em pendência. Sem retorno do Servidor";

                #region Grava arquivo WSArqs
                
                // The record is filled before this call so GravarWSArqs receives the pending
                // values. On false, the caller gets whatever text _erros then holds.
                if (!GravarWSArqs(TipoXML.Processamento, _xmlDoc, _strXML, _objXML, _arquivo, ref _wsArqs, _tipoCanc, ref _erros))
                    return false;
                #endregion

                return true;
            }
            catch (Exception)
            {
                // A bare throw keeps the original stack trace.
                throw;
            }
        }

        /// <summary>
        /// Handles a pending authorization, using type 3, status 3 and code "00".
        /// </summary>
        private static bool Processar_Pendente(string _strXML, XmlDocument _xmlDoc, dynamic _objXML, FileInfo _arquivo, ref CydeRoArqs _wsArqs, ref string _erros)
        {
            try
            {
                ProcessamentosNFCe _processamento = new TaltaBex.ProcessamentosNFCe();
                var _tipoAut = "00"; //Pendencia = 3

                _wsArqs.NomeArq = _arquivo.Name;
                _wsArqs.Tipo_Arq = 3;
                _wsArqs.Info_Arq = "Arquivo recebido em pendência";
                _wsArqs.Status_Arq = 3;
                _wsArqs.WsCstat = 9005; //Status de pendencia
                _wsArqs.WsxMotivo = "Arquivo gerado em pendência. Sem retorno do Servidor";

                #region Grava arquivo WSArqs
                // Same hand-off as in the cancellation path, differing only in the code passed.
                if (!GravarWSArqs(TipoXML.Processamento, _xmlDoc, _strXML, _objXML, _arquivo, ref _wsArqs, _tipoAut, ref _erros))
                    return false;
                #endregion

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        #endregion
    }
}
