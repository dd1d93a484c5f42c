/*
 * Links a processing to a group through a relation table whose id is auto-incremented.
 * GravarRelacionamento first looks the pair up and inserts only when it is missing. Repeated calls
 * therefore do not add a second row for the same pair.
 */
using LinearMonitorCommons.Model;
using System.Data;
using EvneNex.DB;

namespace MideZo.Core.Model
{
    public class ProcessamentoGrupo : BaseModel
    {
        public int IdProcessamento { get; set; }
        public int IdGrupo { get; set; }

        public ProcessamentoGrupo()
        {
            // Unlike GrupoProcessamento, this table's id is generated by the database.
            IdAutoIncrement = true;
            NomeTabela = "relacao_grupo_processamento_monitor_processamento";
            NomeCampoId = "id";
        }

        public void Gravar()
        {
            campos.Clear();
            campos.Add(new Campo { Nome = "id_processamento", Valor = IdProcessamento, TipoDado = "Integer" });
            campos.Add(new Campo { Nome = "id_grupo_processamento", Valor = IdGrupo, TipoDado = "Integer" });

            // The where clause uses the Id held before the call, and Id then takes the value
            // returned by Salvar.
            Id = Salvar(this, $"id = {Id}");
        }
        
        public static ProcessamentoGrupo RecuperaRelacionamento(int idGrupo, int idProcessamento)
        {
            // The pair is matched on both columns without a limit, and only the first returned row
            // is read.
            string instrucoesSQL = "select id, id_processamento, id_grupo_processamento from relacao_grupo_processamento_monitor_processamento" +
                                   $" where id_processamento = {idProcessamento} and id_grupo_processamento = {idGrupo}";

            using (IDbConnection conn = DBHelper.ConexaoBD())
            {
                using (IDataReader reader = DBHelper.RecuperaReader(instrucoesSQL, conn, -1, CommandBehavior.Default))
                {
                    if (!reader.Read()) return null;

                    var processamentoGrupo = new ProcessamentoGrupo
                    {
                        Id = reader.GetInt64(reader.GetOrdinal("id")),
                        IdGrupo = reader.GetInt32(reader.GetOrdinal("id_grupo_processamento")),
                        IdProcessamento = reader.GetInt32(reader.GetOrdinal("id_processamento"))
                    };

                    processamentoGrupo.AlimentaValoresCorrentes(reader);
                    return processamentoGrupo;
                }
            }
        }

        public static void GravarRelacionamento(int idGrupo, int idProcessamento)
        {
            ProcessamentoGrupo procGrupo = RecuperaRelacionamento(idGrupo, idProcessamento);
            // An existing link for this pair means nothing is written.
            if (procGrupo != null) return;

            procGrupo = new ProcessamentoGrupo() {IdGrupo = idGrupo, IdProcessamento = idProcessamento};
            procGrupo.Gravar();
        }
    }
}
