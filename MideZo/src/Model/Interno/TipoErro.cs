/*
 * Keeps the catalog of error types for humanized messages in erros_humanizados_tipo, keyed by an
 * err_tipo taken from the integration payload rather than generated. ImportarIoty looks the type
 * up by Id and copies the stored current values when it is found. Gravar then writes the id and
 * description with SalvarComReplace.
 */
using System;
using System.Data;
using System.Runtime.Serialization;
using LinearMonitorCommons.Model;
using EvneNex.DB;

namespace MideZo.Model.Interno
{
    [DataContract(Name = "error_type")]
    public class TipoErro : BaseModel
    {

        #region Propriedades

        [DataMember(Name = "description")]
        public string Descricao { get; set; }

        /// <summary>
        /// -1 marks an id not yet set from the payload or the database.
        /// </summary>
        [DataMember(Name = "id")]
        public override Int64 Id { get; set; } = -1;

        #endregion Propriedades

        public TipoErro()
        {
            IdAutoIncrement = false;
            NomeCampoId = "err_tipo";
            NomeTabela = "erros_humanizados_tipo";
        }

        public void Gravar()
        {
            campos.Clear();

            // NomeCampoId is err_tipo, so the key column and its value come from this one field.
            campos.Add(new LinearMonitorCommons.Model.Campo() { Nome = NomeCampoId, Valor = Id, TipoDado = "Integer" });
            campos.Add(new LinearMonitorCommons.Model.Campo() { Nome = "descricao", Valor = Descricao, TipoDado = "String" });

            base.SalvarComReplace(this);
        }

        public static void ImportarIoty(TipoErro tipoErro)
        {
            var tipoExistente = RecuperaPorId(tipoErro.Id);
            if (tipoExistente != null)
            {
                // Id already equals the searched value, so only camposCorrentes actually changes
                // here.
                tipoErro.Id = tipoExistente.Id;
                tipoErro.camposCorrentes = tipoExistente.camposCorrentes;
            }
            tipoErro.Gravar();
        }

        public static TipoErro RecuperaPorId(long id)
        {
            // The id is formatted into the SQL text; a missing row makes RecuperaQuery return
            // null.
            return RecuperaQuery(string.Format("select err_tipo, descricao from erros_humanizados_tipo where err_tipo = {0}", id));
        }

        private static TipoErro RecuperaQuery(string query)
        {
            using (var con = DBHelper.ConexaoBD(BancoConexao.velrivel))
            using (var reader = DBHelper.RecuperaReader(query, con))
            {
                if (reader.Read())
                {
                    var tipo = new TipoErro
                    {
                        Id = reader.GetInt32(reader.GetOrdinal("err_tipo")),
                        Descricao = reader.GetString(reader.GetOrdinal("descricao"))
                    };

                    tipo.AlimentaValoresCorrentes(reader);

                    return tipo;
                }
            }

            return null;
        }
    }
}
