/*
 * Maps customers in table cg1 and exposes them as a data contract under the member names set in
 * the DataMember attributes. ImportarSGWeb finds a customer by CPF, or assigns a new code. Gravar
 * then saves the row keyed by cg1_cod, and the method starts a ClienteApp import. The static
 * queries return code-only Cliente instances for customers with overdue debts or no recent
 * purchases, or look up a code by CNPJ. Text placed into SQL goes through EscapaTexto.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.Serialization;
using MideZo.Model.SGWeb.AppPromocao;
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;

namespace MideZo.Model
{
    [DataContract]
    public class Cliente : BaseModel
    {
        [DataMember(Name = "id")]
        public long Codigo { get; set; }
        [DataMember(Name = "nome")]
        public string Nome { get; set; }
        [DataMember(Name = "sobrenome")]
        public string Sobrenome { get; set; }
        [DataMember(Name = "cpf")]
        public string CPF { get; set; }
        [DataMember(Name = "email")]
        public string Email { get; set; }
        [DataMember(Name = "celular")]
        public string Celular { get; set; }
        [DataMember(Name = "dataCadastro")]
        public DateTime DataCadastro { get; set; }
        [DataMember(Name = "dataUltimaAlteracao")]
        public DateTime DataAlteracao { get; set; }

        public Cliente()
        {
            NomeTabela = "cg1";
            NomeCampoId = "cg1_cod";
            IdAutoIncrement = false;
        }

        public Cliente(long codCliente) : this()
        {
            Codigo = codCliente;
        }

        /// <summary>
        /// A match by CPF keeps its existing code with Id = Codigo. With no match the next free
        /// code is taken and Id is set to 0. Either way Gravar runs next, and the ClienteApp import
        /// follows with CPF and DataAlteracao.
        /// </summary>
        public void ImportarSGWeb()
        {
            using (System.Data.IDbConnection conn = DBHelper.ConexaoBD())
            using (System.Data.IDataReader dr = EvneNex.DB.DBHelper.RecuperaReader("select cg1.cg1_cod, cg1.cg1_nome, cg1.cg1_cpf, cg1.cg1_email, cg1.cg1_celular, cg1.cg1_dtcad, cg1.cg1_dtalteracao from cg1 where cg1_cpf = '" + EscapaTexto(CPF) + "'", conn))
            {
                if (dr.Read())
                {
                    Codigo = dr.GetInt32(dr.GetOrdinal("cg1_cod"));
                    Id = Codigo;
                    AlimentaValoresCorrentes(dr);
                }
                else
                {
                    Codigo = ProximoId();
                    Id = 0;
                }
            }
            Gravar();

            ClienteApp clienteApp = new ClienteApp
            {
                CPF = CPF,
                DataReferencia = DataAlteracao
            };

            clienteApp.Importar();
        }

        /// <summary>
        /// When the table is empty, ifnull makes this return 1. Otherwise it returns the highest
        /// code plus one, so a maximum of 41 gives 42.
        /// </summary>
        public static int ProximoId()
        {
            using (System.Data.IDbConnection conn = DBHelper.ConexaoBD())
            using (System.Data.IDataReader dr = EvneNex.DB.DBHelper.RecuperaReader("select ifnull(max(cg1_cod), 0) + 1 as proximo_id from cg1", conn))
            {
                return dr.Read() ? dr.GetInt32(dr.GetOrdinal("proximo_id")) : 1;
            }
        }

        public void Gravar()
        {
            // These characters are removed from the mobile number. For example, "(11) 9876-5432"
            // becomes "11987654321".
            char[] remover = { ' ', '(', ')', '-' };

            campos.Clear();
            campos.Add(new Campo("cg1_cod", Codigo, "Integer"));
            // Nome and Sobrenome are stored together in one column, joined by a single space.
            campos.Add(new Campo("cg1_nome", Nome + " " + Sobrenome, "String"));
            campos.Add(new Campo("cg1_cpf", CPF, "String"));
            campos.Add(new Campo("cg1_email", Email, "String"));
            campos.Add(new Campo("cg1_celular", Util.ReplaceAll(Celular, remover, ""), "String"));
            campos.Add(new Campo("cg1_dtcad", DataCadastro, "DateTime"));
            campos.Add(new Campo("cg1_dtalteracao", DataAlteracao, "DateTime"));

            // Salvar gets a cg1_cod condition so it targets this code's row. Afterwards Id is
            // aligned with Codigo.
            Salvar(this, string.Format("cg1_cod = {0}", Codigo));
            Id = Codigo;
        }

        public static List<Cliente> ComPendenciasFinanceiras(int dias)
        {
            // The cutoff is the system date minus dias. With dias = 30, only due dates more than
            // 30 days back qualify.
            string dataCorte = Helper.FormataData(Helper.DataSistema().AddDays(-dias), 0);

            // Only unsettled fn1 entries count. The customer must have cg1_ativo = 0, the value
            // ClienteBloqueio changes to 1, and autobloqueio set. Grouping by customer returns
            // each customer once.
            return RetornaClientes("" +
                "select fn1.cg1_cod, cg1.cg1_ativo from fn1 inner join cg1 on fn1.cg1_cod = cg1.cg1_cod where " +
                "fn1.fn1_dtbaixa is null and cg1.cg1_ativo = 0 and cg1.cg1_autobloqueio = 1 and fn1.cg6_cod <> -1 " +
                " and fn1.fn1_vencreal < '" + dataCorte + "'" +
                " group by fn1.cg1_cod order by fn1.cg1_cod");
        }

        public static int RecuperaCodigoPeloCNPJ(string cnpj)
        {
            try
            {
                string query = "select cg1_cod from cg1 where cg1_cgc = '" + EscapaTexto(cnpj) + "'";

                using (System.Data.IDbConnection conn = DBHelper.ConexaoBD())
                using (System.Data.IDataReader dr = EvneNex.DB.DBHelper.RecuperaReader(query, conn))
                {
                    // The method returns 0 when no customer has this CNPJ. Errors are logged and
                    // then rethrown.
                    return dr.Read() ? dr.GetInt32(dr.GetOrdinal("cg1_cod")) : 0;
                }
            }
            catch (Exception e)
            {
                EvneNex.DB.DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        public static List<Cliente> SemCompras(int dias)
        {
            string dataCorte = Helper.FormataData(Helper.DataSistema().AddDays(-dias), 0);

            // A customer qualifies when its last purchase is before the cutoff or has never
            // happened, and it was registered before the cutoff, so newly registered customers are
            // skipped.
            return RetornaClientes("" +
                "select cg1_cod from cg1 where cg1_ativo = 0 " +
                "and (cg1_ultcompra < '" + dataCorte + "' or cg1_ultcompra is null) " +
                "and cg1_dtcad < '" + dataCorte + "'" +
                "order by cg1_cod");
        }

        private static List<Cliente> RetornaClientes(string query)
        {
            try
            {
                List<Cliente> clientes = new List<Cliente>();
                using (System.Data.IDbConnection conn = DBHelper.ConexaoBD())
                using (System.Data.IDataReader dr = EvneNex.DB.DBHelper.RecuperaReader(query, conn))
                {
                    while (dr.Read())
                    {
                        // Each instance carries only its code. Callers needing other columns must
                        // load them separately.
                        clientes.Add(new Cliente(dr.GetInt32(dr.GetOrdinal("cg1_cod"))));
                    }
                }
                return clientes;
            }
            catch (Exception e)
            {
                EvneNex.DB.DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        private static string EscapaTexto(string valor)
        {
            // Null becomes an empty string. Backslashes are doubled, then single quotes, so O'Neil
            // becomes O''Neil.
            return (valor ?? "").Replace("\\", "\\\\").Replace("'", "''");
        }
    }
}
