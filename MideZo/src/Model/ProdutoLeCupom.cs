/*
 * Fetches the items of one promotion for one company and maps each row into a data-contract object
 * that serializes as id, shortName, description, premiumDiscount, basicDiscount and price. Rows
 * come from promocao_itens joined to es1p on es1_cod, with the descriptions taken from es1p and
 * the discounts and price from the promotion item.
 */
using LinearMonitorCommons.DB;
using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using System.Runtime.Serialization;
using EvneNex.DB;

namespace MideZo.Model
{
    /// <summary>
    /// Serialization uses the DataMember names, not the property names.
    /// </summary>
    [DataContract]
    public class ProdutoLeCupom
    {
        #region **** PROPRIEDADES ****
        [DataMember(Name = "id")]
        public string Id { get; set; }

        [DataMember(Name = "shortName")]
        public string ShortName { get; set; }

        [DataMember(Name = "description")]
        public string Description { get; set; }

        [DataMember(Name = "premiumDiscount")]
        public decimal PremiumDiscount { get; set; }

        [DataMember(Name = "basicDiscount")]
        public decimal BasicDiscount { get; set; }

        [DataMember(Name = "price")]
        public decimal Price { get; set; }
        #endregion

        #region **** MÉTODOS ****
        public static List<ProdutoLeCupom> RecuperaProdutos(int codigoPromocao, int codigoEmpresa)
        {
            List<ProdutoLeCupom> lstRetorno = new List<ProdutoLeCupom>();

            try
            {
                // desconto is the percent taken off the es1_prvarejo price: with es1_prvarejo
                // 10.00 and valor 8.00 it is 100 - (8 / 10 * 100) = 20.
                string sql = "select a.es1_cod, b.es1_descetiqueta as descricao_reduzida, b.es1_desc as descricao_completa, a.desc_premium, 100 - (valor / es1_prvarejo * 100) as desconto, a.es1_prvarejo";
                sql += " from promocao_itens a";
                sql += " inner join es1p b on a.es1_cod = b.es1_cod";
                // Only items that match both the promotion code and the company code are returned.
                sql += string.Format(" where codigo = {0} and empresa = {1}", codigoPromocao, codigoEmpresa);
                using (IDbConnection conexaoBanco = LinearMonitorCommons.DB.DBHelper.ConexaoBD())
                {
                    using (IDataReader rs = EvneNex.DB.DBHelper.RecuperaReader(sql, conexaoBanco, -1, CommandBehavior.Default))
                    {
                        while (rs.Read())
                        {
                            ProdutoLeCupom itemLista = new ProdutoLeCupom();
                            // es1_cod is read as a string, so Id holds the product code as text.
                            itemLista.Id = rs.GetString(rs.GetOrdinal("es1_cod"));
                            itemLista.ShortName = rs.GetString(rs.GetOrdinal("descricao_reduzida"));
                            itemLista.Description = rs.GetString(rs.GetOrdinal("descricao_completa"));
                            itemLista.PremiumDiscount = rs.GetDecimal(rs.GetOrdinal("desc_premium"));
                            itemLista.BasicDiscount = rs.GetDecimal(rs.GetOrdinal("desconto"));
                            itemLista.Price = rs.GetDecimal(rs.GetOrdinal("es1_prvarejo"));
                            lstRetorno.Add(itemLista);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // The exception is logged but not rethrown, so the method returns the list built
                // so far, which may be empty or partial.
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
            }

            return lstRetorno;
        }
        #endregion
    }
}
