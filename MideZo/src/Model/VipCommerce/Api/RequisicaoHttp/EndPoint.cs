/*
 * Holds the relative API routes used by the sync classes. Each route is appended directly to the
 * integration's base URL, so that base URL must end with the path separator. Placeholders are
 * filled with String.Format in argument order.
 */
namespace MideZo.Model.VipCommerce.Api.RequisicaoHttp
{
    public static class EndPoint
    {
        #region ENDPOINTS DEPARTAMENTO
        public static string POST_DEPARTAMENTO
            = "importacao/departamentos";
        public static string PUT_DEPARTAMENTO
            = "importacao/departamentos/{0}";
        #endregion

        #region ENDPOINTS SECAO
        /// <summary>
        /// {0} is the department's remote code.
        /// </summary>
        public static string POST_SECAO
            = "importacao/departamentos/{0}/secoes";
        public static string PUT_SECAO
            = "importacao/departamentos/{0}/secoes/{1}";
        #endregion

        #region ENDPOINTS CATEGORIA
        public static string POST_CATEGORIA
            = "importacao/departamentos/{0}/secoes/{1}/categorias";
        /// <summary>
        /// {0}, {1} and {2} are the department, section and category remote codes, in the same
        /// order as the arguments in CategoriaVipCommerce.RecuperaRota.
        /// </summary>
        public static string PUT_CATEGORIA
            = "importacao/departamentos/{0}/secoes/{1}/categorias/{2}";
        #endregion
        
        #region ENDPOINTS UNIDADES
        public static string POST_UNIDADE
            = "importacao/unidades";
        public static string PUT_UNIDADE
            = "importacao/unidades/{0}";
        #endregion

        #region ENDPOINTS PRODUTOS
        public static string POST_PRODUTO
            = "importacao/produtos";
        public static string PUT_PRODUTO
            = "importacao/produtos/{0}";
        #endregion

        #region ENDPOINTS VOLUMES
        /// <summary>
        /// {0} fills the product segment and {1} fills the volume segment.
        /// </summary>
        public static string POST_VOLUME
            = "importacao/produtos/{0}/volumes";
        public static string PUT_VOLUME
            = "importacao/produtos/{0}/volumes/{1}";
        #endregion
        
        #region ENDPOINTS INFO NUTRICIONAL
        public static string POST_INFO_NUTRICIONAL
            = "importacao/produtos/{0}/tabela-nutricionais";
        public static string PUT_INFO_NUTRICIONAL
            = "importacao/produtos/{0}/tabela-nutricionais/{1}";
        #endregion
        
        #region ENDPOINTS PRECO ESTOQUE
        /// <summary>
        /// The query string is part of the template, so {1} ends up as the centro_distribuicao_id
        /// parameter value.
        /// </summary>
        public static string GET_PRECO_ESTOQUE
            = "importacao/produtos/{0}/produto-estoque-precos/?centro_distribuicao_id={1}";
        public static string PUT_PRECO_ESTOQUE
            = "importacao/produtos/{0}/produto-estoque-precos/{1}";
        public static string POST_PRECO_ESTOQUE
            = "importacao/produtos/{0}/produto-estoque-precos";
        #endregion

        #region ENDPOINTS CENTRO DISTRIBUICAO
        /// <summary>
        /// {0} is placed in the cnpj query parameter.
        /// </summary>
        public static string GET_CENTRAL_DISTRIBUICAO
            = "importacao/centro-distribuicoes/?cnpj={0}";
        #endregion
    }
}
