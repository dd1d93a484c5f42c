/*
 * Persists a processing group in monitor_grupo_processamentos with an explicit id taken from the
 * group enum rather than generated by the database. Criar builds a group from an enum value,
 * Gravar saves it keyed on Codigo, and RecuperaGrupo loads one back by id with Codigo set to the
 * same value.
 */
using LinearMonitorCommons.Model;
using System;
using System.Data;
using LinearMonitorCommons.DB;
using LinearMonitorCommons;

namespace MideZo.Core.Model
{
    class GrupoProcessamento : BaseModel
    {
        public long Codigo { get; set; }
        public string Descricao { get; set; }

        public GrupoProcessamento()
        {
            NomeTabela = "monitor_grupo_processamentos";
            NomeCampoId = "id";
            // The id is not generated, so Codigo must hold the row's id before Gravar is called.
            IdAutoIncrement = false;
        }

        public void Gravar()
        {
            campos.Clear();
            campos.Add(new Campo("id", Codigo, "Integer"));
            campos.Add(new Campo("descricao", Descricao, "String"));

            // Salvar is matched on id = Codigo, and Id is then set from Codigo because the
            // database supplies no id.
            Salvar(this, $"id = {Codigo}");
            Id = Codigo;
        }

        public static GrupoProcessamento RecuperaGrupo(int id_)
        {
            string instrucoesSQL = $"select id,descricao from monitor_grupo_processamentos where id = {id_} limit 1";

            using (IDbConnection conn = DBHelper.ConexaoBD())
            {
                using (IDataReader reader = DBHelper.RecuperaReader(instrucoesSQL, conn, -1, CommandBehavior.Default))
                {
                    // Returns null when no group has that id.
                    if (!reader.Read()) return null;
                    var grupo = new GrupoProcessamento
                    {
                        Id = reader.GetInt32(reader.GetOrdinal("id")),
                        Descricao = reader.GetString(reader.GetOrdinal("descricao"))
                    };
                    // Codigo mirrors Id so that a later Gravar on this instance writes back to the
                    // same row.
                    grupo.Codigo = grupo.Id;
                    grupo.AlimentaValoresCorrentes(reader);

                    return grupo;
                }
            }
        }

        public static GrupoProcessamento Criar(LinearMonitorCommons.Model.GrupoProcessamento enumValue)
        {
            return new GrupoProcessamento()
            {
                Codigo = enumValue.Id(),
                Descricao = EnumHelper.ResolveName(enumValue)
            };
        }
    }
}
