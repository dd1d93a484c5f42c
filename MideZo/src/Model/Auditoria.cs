/*
 * Writes audit rows to the auditoria table and prunes old ones. Callers build an instance, usually
 * through the three-text constructor, and then call Gravar. Gravar rebuilds the inherited campos
 * list and passes it to Salvar. ApagarRegistros is static and runs raw SQL. It first deletes rows
 * older than a computed cutoff date, then stamps today's date into versao_data.
 */
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;

namespace MideZo.Model
{
    public class Auditoria : BaseModel
    {
        public int Usuario { get; set; }
        public DateTime Data { get; set; }
        public string Modulo { get; set; }
        public string Operacao { get; set; }
        public string Historico { get; set; }
        public string Hora { get; set; }
        public int Empresa { get; set; }
        public string NomeComputador { get; set; }
        public string Sql { get; set; }
        public int Restaurado { get; set; }

        /// <summary>
        /// Table, key column and Empresa = 1 are set here, so the chained constructor gets the same
        /// setup.
        /// </summary>
        public Auditoria()
        {
            NomeTabela = "auditoria";
            NomeCampoId = "codigo";
            Empresa = 1;
        }

        public Auditoria(string modulo, string operacao, string historico) : this()
        {
            Modulo = modulo;
            Operacao = operacao;
            Historico = historico;
        }

        public bool Gravar()
        {
            // Clearing first stops a second Gravar on the same instance from adding every column
            // twice.
            campos.Clear();
            // Date, time and machine name are taken when the row is written. The Data, Hora and
            // NomeComputador properties are not read.
            campos.Add(new Campo("data", Helper.FormataData(0)));
            campos.Add(new Campo("hora", Helper.FormataData(1)));
            campos.Add(new Campo("usuario", 9999));
            campos.Add(new Campo("modulo", Modulo));
            campos.Add(new Campo("operacao", Operacao));
            campos.Add(new Campo("historico", Historico));
            campos.Add(new Campo("csql", Sql));
            campos.Add(new Campo("restaurado", Restaurado));
            campos.Add(new Campo("empresa", Empresa));
            campos.Add(new Campo("nome_computador", Helper.NomeMaquina()));

            // Salvar's return becomes Id, so success means the key it returned is positive.
            Id = Salvar(this);

            return Id > 0;
        }

        public static void ApagarRegistros(int quantidadeDatas)
        {
            try
            {
                DateTime dataCorte = Util.RecuperaDataCorte("select data from auditoria group by data order by data desc", quantidadeDatas);
                // A year of 1 is what default(DateTime) holds, so no delete runs when the cutoff
                // comes back unset.
                if (!dataCorte.Year.Equals(1))
                    ExecutaQuery("delete from auditoria where data < '" + Helper.FormataData(dataCorte, 0) + "'");

                // The versao_data stamp runs only when that table exists, and it runs even if
                // nothing was deleted.
                if (TabelaExiste("versao_data"))
                    ExecutaQuery("update versao_data set auditoria = '" + Helper.FormataData(DateTime.Now.Date, 0) + "'");
            }
            catch
            {
                throw;
            }
        }
    }
}
