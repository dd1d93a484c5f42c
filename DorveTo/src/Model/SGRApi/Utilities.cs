/*
 * Holds fixed column lists for SELECT statements against lookup and registration tables. Each
 * array holds one string with the whole comma-separated list rather than one element per column.
 */
namespace DorveTo.Model.SGRApi
{
    public static class Utilities
    {
        #region Colunas

        /// <summary>
        /// Null dates are turned into the text 0000-00-00 by the IFNULL/CAST wrapper, so callers
        /// always receive a string for these three date columns.
        /// </summary>
        public static string[] colunasCg1 = new string[] { "cg1_cod, IFNULL(Cast(cg1_dtcad as Char), '0000-00-00'), cg1_nome, cg1_fantasia, cg1_end, cg1_numero, cg1_compl, cg1_bairro, cg1_uf, cg1_cidade, cg1_cep, IFNULL(Cast(cg1_data as Char), '0000-00-00') , cg1_fone, cg1_fax, cg1_celular, cg1_contato, cg1_email, cg1_cpf, cg1_rg, cg1_inscestadual, cg1_cgc, cg1_cartao, cg1_ativo,cg1_observacao, cg1_ativo2, cg1_tipopessoa,IFNULL(Cast(cg1_dtalteracao as Char), '0000-00-00')" };

        public static string[] colunasSt_grupoproduto = new string[] { "tab_cod, tab_desc" };

        public static string[] colunasEs1_grupo = new string[] { "es1_cod, es1_grupo,observacoes" };

        public static string[] st_familia = new string[] { "tab_cod,tab_desc" };

        public static string[] st_setorrestaurante = new string[] { "tab_cod,tab_desc" };

        public static string[] st_departamento = new string[] { "tab_cod, tab_desc, tab_valor" };

        public static string[] st_secao = new string[] { "tab_cod,tab_desc, tab_valor" };

        /// <summary>
        /// The value column is cast to text, so readers of this query get it as a string.
        /// </summary>
        public static string[] icms = new string[] { "codigo,codpdv, Cast(valor as Char),descricao" };

        /// <summary>
        /// An empty tab_valor becomes '0', and a decimal comma is replaced by a dot, so '1,5' is
        /// returned as '1.5'.
        /// </summary>
        public static string[] st_um = new string[] { "tab_cod,tab_desc, REPLACE(IF(LENGTH(tab_valor) = 0, '0',tab_valor), ',', '.')" };

        public static string[] st_motivocancelamentopdv = new string[] { "tab_cod,tab_desc,tab_valor" };

        public static string[] st_observacoes = new string[] { "tab_cod,tab_desc" };

        #endregion
    }
}
