/*
 * Keeps one control row per CaixaBanco entry in fn5_aux, keyed by the entry's number and company.
 * BuildFromCaixaBanco first looks the row up with RecuperarPorCaixaBanco. When no row exists it
 * prepares a new object with inclusion data; otherwise it stamps alteration data on the loaded
 * one. Gravar then fills the inherited campos list with every column and hands the object to
 * Salvar, after which Numero is taken from Id.
 */
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.Data;

namespace MideZo.Model
{
    public class CaixaBancoControle : BaseModel
    {
        public long Numero { get; set; }
        public int IdEmpresa { get; set; }
        public DateTime DataHoraInclusao { get; set; }
        public DateTime? DataHoraAlteracao { get; set; }
        public int IdUsuarioInclusao { get; set; }
        public int? IdUsuarioAlteracao { get; set; }
        public int Origem { get; set; }

        public CaixaBancoControle()
        {
            NomeTabela = "fn5_aux";
            NomeCampoId = "fn5_num";
            // The id column is not auto-incremented, so the key value written to fn5_num comes
            // from Numero in Gravar.
            IdAutoIncrement = false;
        }

        public bool Gravar()
        {
            // campos is cleared first so columns from an earlier call are not sent a second time.
            campos.Clear();
            campos.Add(new Campo("fn5_num", Numero, "Integer"));
            campos.Add(new Campo("fn5_empresa", IdEmpresa, "Integer"));
            campos.Add(new Campo("datahora_inclusao", DataHoraInclusao, "DateTime"));
            // A missing alteration time is sent as the text "null" with type "null" instead of a
            // DateTime value; the alteration user below follows the same pattern.
            campos.Add(DataHoraAlteracao.HasValue ? new Campo("datahora_alteracao", DataHoraAlteracao.Value, "DateTime") : new Campo("datahora_alteracao", "null", "null"));
            campos.Add(new Campo("usuario_inclusao", IdUsuarioInclusao, "Integer"));
            campos.Add(IdUsuarioAlteracao.HasValue ? new Campo("usuario_alteracao", IdUsuarioAlteracao.Value, "Integer") : new Campo("usuario_alteracao", "null", "null"));
            campos.Add(new Campo("origem", Origem, "Integer"));
            Salvar(this);

            // Numero is overwritten with whatever Id holds once Salvar returns, and the result is
            // true only when that Id is positive; an object built by BuildNewFromCaixaBanco
            // carries its key in Numero, not in Id.
            Numero = Id;
            return Id > 0;
        }

        public static CaixaBancoControle BuildFromCaixaBanco(CaixaBanco caixaBanco)
        {
            var caixaBancoControle = RecuperarPorCaixaBanco(caixaBanco);
            if (caixaBancoControle == null)
            {
                caixaBancoControle = BuildNewFromCaixaBanco(caixaBanco);
            }
            else
            {
                // An existing row keeps its inclusion data; only the alteration time (local clock)
                // and the fixed user value 9999 are set.
                caixaBancoControle.DataHoraAlteracao = DateTime.Now;
                caixaBancoControle.IdUsuarioAlteracao = 9999;
            }
            return caixaBancoControle;
        }

        private static CaixaBancoControle BuildNewFromCaixaBanco(CaixaBanco caixaBanco)
        {
            // Only Numero, IdEmpresa and the inclusion fields are set; Id stays at its default,
            // the alteration fields stay null and Origem stays 0.
            return new CaixaBancoControle
            {

                Numero = caixaBanco.Id,
                IdEmpresa = caixaBanco.EmpresaCodigo,
                DataHoraInclusao = DateTime.Now,
                IdUsuarioInclusao = 9999
            };
        }

        public static CaixaBancoControle RecuperarPorCaixaBanco(CaixaBanco caixaBanco)
        {
            // Both keys are interpolated into the SQL text as numbers; LIMIT 1 and the return
            // inside the loop mean only the first matching row is ever used.
            var query = @"SELECT fn5_num, fn5_empresa, datahora_inclusao, datahora_alteracao, usuario_inclusao, usuario_alteracao, origem FROM fn5_aux" +
                        $" WHERE fn5_num = {caixaBanco.Id} AND fn5_empresa = {caixaBanco.EmpresaCodigo} LIMIT 1";
            using (IDbConnection conn = EvneNex.DB.DBHelper.ConexaoBD(EvneNex.DB.BancoConexao.velrivel))
            {
                using (IDataReader dr = EvneNex.DB.DBHelper.RecuperaReader(query, conn))
                {
                    while (dr.Read())
                    {
                        var caixaBancoControle = new CaixaBancoControle
                        {
                            Id = dr.GetInt64(dr.GetOrdinal("fn5_num")),
                            IdEmpresa = dr.GetInt32(dr.GetOrdinal("fn5_empresa")),
                            IdUsuarioInclusao = dr.GetInt32(dr.GetOrdinal("usuario_inclusao")),
                            Origem = dr.GetInt32(dr.GetOrdinal("origem")),
                        };
                        // Year 1 acts as the marker for a NULL column, and the property is
                        // assigned only when the database gave a value. A NULL inclusion time
                        // therefore leaves DataHoraInclusao at DateTime.MinValue, and a NULL
                        // alteration time leaves DataHoraAlteracao null.
                        var dataHoraInclusao = new DateTime(1, 1, 1);
                        if (!dr.IsDBNull(dr.GetOrdinal("datahora_inclusao")))
                        {
                            dataHoraInclusao = dr.GetDateTime(dr.GetOrdinal("datahora_inclusao"));
                        }

                        if (dataHoraInclusao.Year != 1)
                        {
                            caixaBancoControle.DataHoraInclusao = dataHoraInclusao;
                        }

                        var dataHoraAlteracao = new DateTime(1, 1, 1);
                        if (!dr.IsDBNull(dr.GetOrdinal("datahora_alteracao")))
                        {
                            dataHoraAlteracao = dr.GetDateTime(dr.GetOrdinal("datahora_alteracao"));
                        }

                        if (dataHoraAlteracao.Year != 1)
                        {
                            caixaBancoControle.DataHoraAlteracao = dataHoraAlteracao;
                        }

                        // Unlike the times, a NULL usuario_alteracao becomes 0 rather than null,
                        // so Gravar would send 0 instead of the "null" marker.
                        int usuarioAlteracao = 0;
                        if (!dr.IsDBNull(dr.GetOrdinal("usuario_alteracao")))
                        {
                            usuarioAlteracao = dr.GetInt32(dr.GetOrdinal("usuario_alteracao"));
                        }

                        caixaBancoControle.IdUsuarioAlteracao = usuarioAlteracao;
                        caixaBancoControle.Numero = caixaBancoControle.Id;
                        caixaBancoControle.AlimentaValoresCorrentes(dr);
                        return caixaBancoControle;
                    }
                }
            }
            // Reached when no row matches, which makes BuildFromCaixaBanco create a new control
            // object.
            return null;
        }
    }
}
