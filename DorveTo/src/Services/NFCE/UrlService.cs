/*
 * Loads the NFC-e lookup tables into lists of models: per-state, per-environment QR-code and
 * consultation URLs, and the web service endpoints by authorizer, version, model, environment and
 * service. Each method opens its own connection, runs a fixed query, and projects every row
 * through the reader extension. ToList materializes the rows before the reader and the connection
 * are disposed. NULL columns become defaults.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using DorveTo.Model.NFCe;
using EvneNex.DB;
using EvneNex.Model;

namespace DorveTo.Services.NFCE
{
    /// <summary>
    /// Yields rows lazily, so the reader must stay open until the sequence has been enumerated.
    /// </summary>
    static class Extension
    {
        /// <summary>
        /// Each enumeration advances the same reader, so a second pass over the sequence yields no
        /// rows, since Read keeps returning false once the end is reached.
        /// </summary>
        public static IEnumerable<T> Select<T>(this IDataReader reader,
            Func<IDataReader, T> projection)
        {
            while (reader.Read())
            {
                // The projection receives the reader positioned on the current row, so it must
                // copy the values out rather than keep the reader.
                yield return projection(reader);
            }
        }

    }

    class UrlService
    {

        public List<UrlNFCe> BuscarUrls()
        {
            using (IDbConnection conexao = DBHelper.ConexaoBD())
            {
                using (IDataReader reader = DBHelper.RecuperaReader("select estado, ambiente, url_qrcode, url_consulta from urls_nfce",
                                   conexao))
                {
                    // ToList runs inside the using blocks so every row is read before the reader
                    // and the connection are disposed. NULL columns become null or 0 instead of
                    // throwing.
                    return reader.Select(r => new UrlNFCe
                    {
                        Estado = (r["estado"] is DBNull) ? null : r["estado"].ToString(),
                        Ambiente = (r["ambiente"] is DBNull) ? (short)0 : Convert.ToInt16(r["ambiente"]),
                        UrlQrcode = (r["url_qrcode"] is DBNull) ? null : r["url_qrcode"].ToString(),
                        UrlConsulta = (r["url_consulta"] is DBNull) ? null : r["url_consulta"].ToString()
                    }).ToList();
                }
            }
        }

        public List<WebService> BuscarWebServicesUrls()
        {
            using (IDbConnection conexao = DBHelper.ConexaoBD())
            {
                using (IDataReader reader = DBHelper.RecuperaReader("select autorizador, versao, modelo, ambiente, servico_id,url,data_alteracao from webservices_nfce",
                                   conexao))
                {
                    // Same pattern as BuscarUrls. NULL numeric columns become 0, and a NULL
                    // data_alteracao becomes DateTime.MinValue. The direct DateTime cast requires
                    // a date-typed column. A servico_id with no Servicos member still casts,
                    // giving an unnamed enum value.
                    return reader.Select(r => new WebService
                    {
                        Autorizador = (r["autorizador"] is DBNull) ? null : r["autorizador"].ToString(),
                        Versao = (r["versao"] is DBNull) ? 0 : Convert.ToInt16(r["versao"]),
                        Modelo = (r["modelo"] is DBNull) ? 0 : Convert.ToInt32(r["modelo"]),
                        Ambiente = (r["ambiente"] is DBNull) ? 0 : Convert.ToInt32(r["ambiente"]),
                        Servico = (Servicos)((r["servico_id"] is DBNull) ? 0 : Convert.ToInt32(r["servico_id"])),
                        Url = (r["url"] is DBNull) ? null : r["url"].ToString(),
                        DataAlteracao = (r["data_alteracao"] is DBNull) ? default(DateTime) : (DateTime)r["data_alteracao"]

                    }).ToList();
                }
            }
        }


    }
}
