/*
 * Reads a product return's state or records the point-of-sale answer for it, chosen by iTipo. Mode
 * 0 reads the devolucao_prod row for the given code and company, with a subquery that totals its
 * prod_devolvido lines, and builds a pipe-delimited reply. Mode 1 splits a pipe-delimited answer
 * and updates that same row's status. Any exception, including a bad date or too few fields, makes
 * the method return an empty string.
 */
using System;
using System.Runtime.Serialization;
using System.Data;
using System.Globalization;
using EvneNex.DB;

namespace DorveTo.Model.ConsultasDorvaTro
{
    [DataContract()]
    public class DevolucaoProdutoSG : EvneNex.Model.BaseModel
    {

        //14.09.2021 iTipo = 0 Consultar, 1 envia resposta DorvaTro
        public String Controle_DevolucaoProduto(String linhaDevProd = "", Int64 nCodDevProd = 0, Int32 nEmpLogin = 0, Int32 iTipo = 0)
        {
            // Stays empty when mode 0 finds no row, in every mode 1 call, and for any other iTipo.
            String iRet = "";
            DataRow rwDevProd = null;
            String sql = "";
            try
            {
                switch (iTipo)
                {
                    case 0:
                        sql = "select d.status";
                        // Each line's total is qtde times preco, truncated to two places, minus
                        // desconto, plus acrescimo, valorst and Valoripi. For example, qtde 3 and
                        // preco 1.337 give 4.011, which truncates to 4.01.
                        sql += ", (select sum(truncate(p.qtde * p.preco, 2) -  p.desconto + p.acrescimo + p.valorst +  p.Valoripi) from prod_devolvido p  where p.coddevolucao = d.codigo  and codempresa = d.codempresa) as total";
                        sql += ", d.codcliente , d.cgv_cod, d.datadevolv, d.codigo  ";

                        sql += " from devolucao_prod d where d.codigo = " + nCodDevProd.ToString() + " and d.codempresa = " + nEmpLogin.ToString();
                        var DtSource = ExecutaQueryDT(sql);
                        if (DtSource != null && DtSource.Rows.Count != 0)
                        {
                            // The loop keeps only the last row, so if several rows matched, the
                            // last one wins.
                            foreach (var objItem in DtSource.Rows)
                                rwDevProd = (DataRow)objItem;

                            // Only status 0 gets the reply
                            // "1|total|codcliente|cgv_cod|datadevolv"; any other status returns
                            // "0".
                            if (Convert.ToInt16(rwDevProd["status"]) == 0) {
                                iRet = "1|" + DBHelper.gvgpt(rwDevProd["Total"].ToString()) + "|" + rwDevProd["codcliente"]?.ToString() + "|" 
                                    + rwDevProd["cgv_cod"]?.ToString() + "|"
                                    + rwDevProd["datadevolv"]?.ToString();
                        }
                            else
                                iRet = "0";
                        }
                        break;
                    case 1://update 
                        // Expected fields are the flag, coupon number, coupon date and register;
                        // the "S" branch reads indexes 1 to 3, so a shorter line throws and the
                        // catch returns "".
                        var liRetorno = linhaDevProd.Split('|');
                        if (liRetorno[0] == "S") {
                            // The date is parsed using the current culture and written as yyyy-MM-dd HH:mm:ss.
                            sql = "update devolucao_prod set status = 1 , pdv_cupom = '" + Escapar(liRetorno[1]) + "', pdv_dtcupom = '" 
                                + Convert.ToDateTime(liRetorno[2]).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "', pdv_caixa = '" + Escapar(liRetorno[3]) + "' where codempresa = " 
                                + nEmpLogin.ToString() + " and codigo = " + nCodDevProd.ToString();
                            ExecutaQuery(sql);
                        }
                        // "N" sets status 9. A flag other than "S" or "N" changes nothing.
                        if (liRetorno[0] == "N") {
                            sql = "update devolucao_prod set status = 9 where codempresa = " + nEmpLogin.ToString() + 
                                " and codigo = " + nCodDevProd.ToString();
                            ExecutaQuery(sql);
                        }

                        break;
                }



                return iRet;
            }
            catch (Exception)
            {

                return "";
            }
        }

        /// <summary>
        /// Backslashes are doubled and single quotes doubled, so O'Neil\x becomes O''Neil\\x inside
        /// the quoted SQL literal; null passes through as null.
        /// </summary>
        private static string Escapar(string valor)
        {
            if (valor == null)
                return null;

            return valor.Replace("\\", "\\\\").Replace("'", "''");
        }
    }
}
