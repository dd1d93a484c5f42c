/*
 * Collects up to five cgh_cf codes from the cgh table into one CFOPRecriarXML instance, one for
 * each ECF flag column (venda, venda ST, produção, produção ST, combustível). LoodCFOP is the only
 * way to build an instance, because the constructor is private. It runs one query for rows that
 * have any flag set to 1, then walks the rows and fills each property from the first row whose
 * matching flag is positive. Properties with no flagged row stay as empty strings.
 */
using System;
using System.Data;

namespace EvneNex.Model
{
    public class CFOPRecriarXML
    {
        public String Tributado { get; set; }
        public String SubstitutoTributario { get; set; }
        public String TributadoIndustria { get; set; }
        public String SubstitutoTributarioIndustria { get; set; }
        public String Combustivel { get; set; }

        /// <summary>
        /// Starting every property at "" is what lets LoodCFOP's Equals("") tests tell which slots
        /// are still unfilled.
        /// </summary>
        private CFOPRecriarXML()
        {
            Tributado = "";
            SubstitutoTributario = "";
            TributadoIndustria = "";
            SubstitutoTributarioIndustria = "";
            Combustivel = "";
        }

        /// <summary>
        /// Busca os CFOP's cadastrados na tabela CGH que estejam vinculado ao ECF.
        /// </summary>
        /// <returns>Instância preenchida com os CFOP vinculados ao ECF.</returns>
        public static CFOPRecriarXML LoodCFOP()
        {
            try
            {
                CFOPRecriarXML instance = new CFOPRecriarXML();

                DataTable dtCfop = BaseModel.ExecutaQueryDT("select cgh_cf, cgh_ecfvenda, cgh_ecfvendast, cgh_ecfproducao, cgh_ecfproducaost, cgh_ecfcombustivel from cgh" +
                                                        " where cgh_ecfvenda = 1 or cgh_ecfvendast = 1 or cgh_ecfproducao = 1 or cgh_ecfproducaost = 1 or cgh_ecfcombustivel = 1");

                // A single row can fill several properties when more than one of its flags is set.
                // Because the query has no ORDER BY, which row counts as first depends on the
                // order the database returns.
                foreach (DataRow dr in dtCfop.Rows)
                {
                    // The Equals("") guard keeps the first match. For example, if two rows both
                    // have cgh_ecfvenda = 1, only the earlier row's cgh_cf becomes Tributado. The
                    // code is passed through Convert.ToInt32 before ToString.
                    if (instance.Tributado.Equals("") && Convert.ToInt32(dr["cgh_ecfvenda"]) > 0)
                        instance.Tributado = Convert.ToInt32(dr["cgh_cf"]).ToString();

                    if (instance.SubstitutoTributario.Equals("") && Convert.ToInt32(dr["cgh_ecfvendast"]) > 0)
                        instance.SubstitutoTributario = Convert.ToInt32(dr["cgh_cf"]).ToString();

                    if (instance.TributadoIndustria.Equals("") && Convert.ToInt32(dr["cgh_ecfproducao"]) > 0)
                        instance.TributadoIndustria = Convert.ToInt32(dr["cgh_cf"]).ToString();

                    if (instance.SubstitutoTributarioIndustria.Equals("") && Convert.ToInt32(dr["cgh_ecfproducaost"]) > 0)
                        instance.SubstitutoTributarioIndustria = Convert.ToInt32(dr["cgh_cf"]).ToString();

                    if (instance.Combustivel.Equals("") && Convert.ToInt32(dr["cgh_ecfcombustivel"]) > 0)
                        instance.Combustivel = Convert.ToInt32(dr["cgh_cf"]).ToString();
                }

                if (dtCfop != null)
                    dtCfop.Dispose();

                return instance;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
