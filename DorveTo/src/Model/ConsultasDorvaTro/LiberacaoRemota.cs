/*
 * Records a remote release request from a point-of-sale register in LiberacaoPdv, and later polls
 * for its answer. EnviarSolicitacao inserts the request. ReceberRetorno finds it by datahora,
 * empresa, caixa and cupom, so the caller must pass the same datahora string it used for the
 * insert. The status and usuariolibera properties carry the values read back. Failures are logged
 * and turned into false or "".
 */
using System;
using System.Data;
using System.Runtime.Serialization;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;

namespace DorveTo.Model.ConsultasDorvaTro
{
    public class LiberacaoRemota : BaseModel
    {
        /// <summary>
        /// Holds the last insert statement built by EnviarSolicitacao; it is instance state and is
        /// overwritten on each call.
        /// </summary>
        string query = "";

        [DataMember(Name = "status")]
        public int status { get; set; }

        [DataMember(Name = "usuariolibera")]
        public int usuariolibera { get; set; }

        public bool EnviarSolicitacao(int empresa, int operador, int caixa, string observacao, String datahora, int cupom, Int32 codtipoliberacao)
        {

            try
            {
                this.query = "insert into LiberacaoPdv(empresa, operador, caixa, observacao, datahora, cupom, codtipoliberacao) values(" +
                    string.Format("{0}, {1}, {2}, '{3}', '{4}', {5}, {6})",
                    empresa, operador, caixa, Escapar(observacao), Escapar(datahora), cupom, codtipoliberacao);

                ExecutaQuery(this.query);

                return true;
                
            }
            catch (Exception e)
            {
                Util.CriarLog(e.Message + "//" + e.StackTrace, "LiberacaoRemota.cs", "EnviarSolicitacao", false, false, false, false, TipoLog.Erro);
                return false;
            }

        }

        public string ReceberRetorno(int empresa, int caixa, string datahora, int cupom)
        {
            try
            {
                string sql = "SELECT status, usuariolibera from LiberacaoPdv WHERE datahora = '"
                     + Escapar(datahora) + "' and empresa = " + empresa.ToString() + " and caixa = " + caixa.ToString() + " and cupom = " + cupom.ToString() + " limit 1";

                // A fresh instance keeps status at 0 when no row is found, which leads to the ""
                // result below.
                LiberacaoRemota myLiberacao = new LiberacaoRemota();

                using (var conn = DBHelper.ConexaoBD())
                using (var dr = (IDataReader)DBHelper.RecuperaReader(sql, conn))
                {

                    if (DBHelper.HasRow(dr))
                    {
                        // With limit 1 this loop runs at most once.
                        while (dr.Read())
                        {
                            // GetInt16 requires both columns to come back as 16-bit integers;
                            // another type throws and the method returns "".
                            myLiberacao.status = dr.GetInt16(dr.GetOrdinal("status"));
                            myLiberacao.usuariolibera = dr.GetInt16(dr.GetOrdinal("usuariolibera"));
                        }
                    }
                }

                // Status 1 returns the approving user's code, so usuariolibera 7 gives "7". Status
                // 2 returns "0", and pending, unknown or missing rows return "".
                if (myLiberacao.status == 1)
                    return Convert.ToString(myLiberacao.usuariolibera);
                else if (myLiberacao.status == 2)
                    return "0";

                return "";


            }
            catch (Exception e)
            {
                Util.CriarLog(e.Message + "//" + e.StackTrace, "LiberacaoRemota.cs", "ReceberRetorno", false, false, false, false, TipoLog.Erro);
                return "";
            }
        }

        private static string Escapar(string valor)
        {
            if (valor == null)
                return null;

            return valor.Replace("\\", "\\\\").Replace("'", "''");
        }
    }

}
