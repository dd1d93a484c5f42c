/*
 * Shared base for the department, section and category sync classes. It finds local rows that
 * differ from what was last sent and records each successful send. RecuperaPendentes compares
 * NomeTabela against NomeTabelaEnviados and builds subclass instances through CriarObj. The
 * subclass's Integrar sends one instance and passes the response to GravarRegistroEnviado. That
 * method stores the remote code, so the row drops off the pending list and later sends use PUT.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Runtime.Serialization;
using MideZo.Model.VipCommerce.Api.RequisicaoHttp;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using EvneNex.DB;

namespace MideZo.Model.VipCommerce.Api.Mercadologico
{
    [DataContractAttribute]
    public abstract class ClassificacaoMercadologicaVipCommerce: BaseModel
    {
        public enum TipoRequisicao
        {
            Post,
            Put
        }

        [IgnoreDataMember]
        public int? Id { get; set; }

        [IgnoreDataMember]
        public int CodigoInterno { get; set; }
        
        [DataMember(Name = "descricao")]
        public string Descricao { get; set; }

        [IgnoreDataMember]
        public bool Ativo { get; set; }
        
        [IgnoreDataMember]
        public string NomeTabelaEnviados { get; set; }

        /// <summary>
        /// Remote id read from the sent table. 0 means none is known yet, which makes the
        /// subclasses' Integrar use POST instead of PUT.
        /// </summary>
        public int CodigoVipCommerce { get; set; }

        public List<ClassificacaoMercadologicaVipCommerce> RecuperaPendentes()
        {
            try
            {
                List<ClassificacaoMercadologicaVipCommerce> list = new List<ClassificacaoMercadologicaVipCommerce>();
                // A row is pending when it has no sent record, or when its description or active
                // flag differs from the recorded one. The IF turns a missing sent record into code
                // 0, and b.id stays null, so GravarRegistroEnviado inserts a new row.
                string strSql = $"SELECT b.id, a.codigo, a.descricao, a.ativo, b.descricao, if(b.codigo_vipcommerce is null, 0, b.codigo_vipcommerce) as codigo_vipcommerce\r\n                                  FROM {NomeTabela} a\r\n                                  LEFT JOIN {NomeTabelaEnviados} b ON a.codigo = b.codigo\r\n                                  WHERE (b.descricao IS NULL OR (a.descricao <> b.descricao)) OR (b.ativo IS NULL OR (a.ativo <> b.ativo)) \r\n                                  ORDER BY a.codigo";
                using (var conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var rs = DBHelper.RecuperaReader(strSql, conn))
                    {
                        while (rs.Read())
                        {
                            Id = null;
                            var classificacaoMercadologica = CriarObj();
                            classificacaoMercadologica.CodigoInterno = rs.GetInt32(rs.GetOrdinal("codigo"));
                            // The active column is read as an integer, and only 1 counts as
                            // active.
                            classificacaoMercadologica.Ativo = rs.GetInt32(rs.GetOrdinal("ativo")) == 1;
                            classificacaoMercadologica.Descricao = Util.ObrigaAlfa(rs.GetString(rs.GetOrdinal("descricao")));
                            classificacaoMercadologica.CodigoVipCommerce = rs.GetInt32(rs.GetOrdinal("codigo_vipcommerce"));
                            // Keeps the id of the sent record when there is one, so the REPLACE in
                            // GravarRegistroEnviado overwrites that row instead of adding another.
                            classificacaoMercadologica.Id = rs.IsDBNull(rs.GetOrdinal("id")) ? (int?)null : rs.GetInt32(rs.GetOrdinal("id"));
                            list.Add(classificacaoMercadologica);
                        }
                    }
                }
                return list;
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// A non-success response writes nothing, so the row stays pending and RecuperaPendentes
        /// picks it up again. The method returns true either way, and only an exception signals
        /// failure.
        /// </summary>
        public bool GravarRegistroEnviado(HttpResponseMessage response)
        {
            try
            {
                if (response.IsSuccessStatusCode)
                {
                    if (response.RequestMessage.Method.Method == "POST")
                    {
                        // Only a POST reply is read for the new id, and that id is kept only while
                        // CodigoVipCommerce is still 0.
                        var responseBody = JsonConvert.DeserializeObject<ResponseHttp>(response.Content.ReadAsStringAsync().Result);
                        if (CodigoVipCommerce == 0)
                        {
                            CodigoVipCommerce = responseBody.Data.Id;
                        }
                    }
                    
                    // Backslashes and single quotes are doubled before quoting. Example: Id null,
                    // CodigoInterno 5, Descricao Pet's, active, remote code 12 gives values
                    // (null,5,'Pet''s',1,12).
                    ExecutaQuery($"replace into {NomeTabelaEnviados} (id, codigo, descricao, ativo, codigo_vipcommerce) values " +
                                             $"({(!Id.HasValue ? "null" : Id.ToString())}," +
                                             $"{CodigoInterno}," +
                                             $"'{Descricao?.Replace("\\", "\\\\").Replace("'", "''")}'," +
                                             $"{(Ativo ? 1 : 0)}," +
                                             $"{CodigoVipCommerce})");

                }
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Lets RecuperaPendentes create instances of the concrete subclass without knowing its
        /// type.
        /// </summary>
        protected abstract ClassificacaoMercadologicaVipCommerce CriarObj();
    }
}
