/*
 * Reads and updates the pending flag of payable titles in fn2. ExecutarBusca loads titles matching
 * a condition supplied by the caller. AtualizarTituloPendente writes only number, company and flag
 * back through Salvar, with a where clause on both keys, and then records an audit entry.
 */
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace MideZo.Model
{
    public class ContasPagar : Financeiro
    {
        public ContasPagar()
        {
            NomeTabela = "fn2"; 
            NomeCampoId = "fn2_num";
        }

        public bool Pendente { get; set; }

        public void AtualizarTituloPendente()
        {
            try
            {
                campos.Clear();
                campos.Add(new Campo("fn2_num", Numero, "Integer"));
                campos.Add(new Campo("fn2_empresa", EmpresaCodigo, "Integer"));
                // true is stored as 1 and false as 0, matching how ExecutarBusca reads the column
                // back.
                campos.Add(new Campo("fn2_pendente", Pendente ? 1 : 0, "Integer"));

                // The where clause limits the save to the row with this number and company; the
                // audit text below uses Numero after it has been reset from Id.
                Salvar(this, String.Format("fn2_num = {0} and fn2_empresa = {1}", Numero, EmpresaCodigo));

                Numero = Id;

                var descricao = String.Format("Filial: {0} - Financeiro: {1} - Processamento Título expirados para pagamento.",EmpresaCodigo, Numero);
                Auditoria auditoria = new("Fechamento Diário", "Pagar Pendente", descricao);
                auditoria.Gravar();
            }
            catch
            {
                throw;
            }
        }

        public static List<ContasPagar> ExecutarBusca(string filtro)
        {
            try
            {
                List<ContasPagar> lista = new();
                string query = "select fn2_num, fn2_empresa, fn2_pendente from fn2 ";
                // filtro is placed verbatim after "where", so it must be a complete SQL condition
                // on fn2 columns; an empty string leaves a bare where.
                query += " where " + filtro + " ";

                using (IDbConnection conn = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                {
                    using (IDataReader dr = EvneNex.DB.DBHelper.RecuperaReader(query, conn))
                    {
                        while (dr.Read())
                        {
                            // Id and Numero both come from fn2_num; only a pendente value of
                            // exactly 1 reads as true, and 0 or any other number reads as false.
                            var c = new ContasPagar
                            {
                                Id = dr.GetInt32(dr.GetOrdinal("fn2_num")),
                                Numero = dr.GetInt32(dr.GetOrdinal("fn2_num")),

                                EmpresaCodigo = dr.GetInt16(dr.GetOrdinal("fn2_empresa")),
                                Pendente = dr.GetInt16(dr.GetOrdinal("fn2_pendente")) == 1,
                            };
                            c.AlimentaValoresCorrentes(dr);

                            lista.Add(c);
                        }
                    }
                }

                return lista;
            }
            catch (Exception ex)
            {
                // The error is logged together with the current method and then rethrown to the
                // caller.
                EvneNex.DB.DBHelper.TrataErroLog(ex, System.Reflection.MethodInfo.GetCurrentMethod());
                throw;
            }
        }
    }
}
