/*
 * Holds the payload reported for one task run: a company identifier, the task id, an execution
 * timestamp string and the rows produced, under the JSON keys company_id, task_id, execution_date
 * and records. The two richer constructors chain through the three-argument one, which leaves
 * Registros null.
 */
using LinearMonitorCommons.Model;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace MideZo.Core.Model
{
    [DataContract()]
    public class Retorno
    {
        [DataMember(Name = "company_id")]
        public string CnpjEmpresa { get; set; }

        [DataMember(Name = "task_id")]
        public long IdTarefa { get; set; }

        [DataMember(Name = "execution_date")]
        public string DataExecucao { get; set; }

        [DataMember(Name = "records")]
        public List<Registro> Registros { get; set; }

        public Retorno(string cnpjEmpresa, long idTarefa, string dataExecucao)
        {
            CnpjEmpresa = cnpjEmpresa;
            IdTarefa = idTarefa;
            DataExecucao = dataExecucao;
        }

        public Retorno(string cnpjEmpresa, List<Registro> registros, long idTarefa, string dataExecucao) : this(cnpjEmpresa, idTarefa, dataExecucao)
        {
            Registros = registros;
        }

        /// <summary>
        /// Wraps a single Campo in a one-row records list, so a run that only changes data still
        /// reports a records array, as with the x_executado marker built in Tarefa.
        /// </summary>
        public Retorno(string cnpjEmpresa, Campo campo, long idTarefa, string dataExecucao) : this(cnpjEmpresa, idTarefa, dataExecucao)
        {
            List<Campo> campos = new List<Campo>() { campo };
            List<Registro> registros = new List<Registro>() { new Registro(campos) };
            Registros = registros;
        }
    }
}
