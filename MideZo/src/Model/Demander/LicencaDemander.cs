/*
 * Holds a company identifier and a salesman count, read and written under the data-contract names
 * company_id and salesman_count. Gravar stores a list of them in the control_sallesman table.
 */
using LinearMonitorCommons.Model;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace MideZo.Model.Demander
{
    [DataContract]
    public class LicencaDemander : BaseModel
    {
        [DataMember(Name = "company_id")]
        public string CompanyId { get; set; }

        [DataMember(Name = "salesman_count")]
        public int SalesmanCount { get; set; }

        public static void Gravar(List<LicencaDemander> licencas)
        {
            // One connection is opened for the whole list and disposed when the loop ends. An
            // empty list opens and closes it without running any statement.
            using (var conn = EvneNex.DB.DBHelper.ConexaoBD(EvneNex.DB.BancoConexao.velrivel))
            {
                foreach (var licenca in licencas)
                {
                    // The company identifier is first turned into a branch code by
                    // Empresa.ObterCodigo. The replace statement then overwrites any existing row
                    // that has the same unique key instead of adding a second one.
                    var sql = string.Format("replace into control_sallesman(id_branch, count_sallesman) values({0}, '{1}')", Model.Empresa.ObterCodigo(licenca.CompanyId), licenca.SalesmanCount);

                    BaseModel.ExecutaQuery(sql, conn);
                }
            }
        }
    }
}
