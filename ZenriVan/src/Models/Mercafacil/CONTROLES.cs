using System;
using ZenriVan.Interfaces;

namespace ZenriVan.Models.Mercafacil
{
    /// <summary>
    /// Implementação das contantes de controle para Intergarção com MercaFacil
    /// </summary>
    public struct CONTROLES : ICONTROLES
    { 
        /// <summary>
        /// Constante que guarda o nome da tabela de controles de operadores
        /// </summary>
        public const string OPERADORES = "mercafacil_controle_operadores";

        /// <summary>
        /// Constante que guarda o nome da tabela de controle de produtos 
        /// </summary>
        public const string PRODUTOS = "mercafacil_controle_produtos";

        /// <summary>
        /// Constante que guarda o nome da tabela de controle de cupons
        /// </summary>
        public const string CUPONS = "mercafacil_controle_cupons";

        /// <summary>
        /// Constante que guarda o nome da tabela de controle de cupons de cancelamento
        /// </summary>
        public const string CANCELAMENTOS = "mercafacil_controle_cupons_cancelamento";

        /// <summary>
        /// Constante que guarda o noem da tabela de controle de cupons de nao enviados.
        /// </summary>
        public const string CUPONS_NAO_ENVIADOS = "mercafacil_controle_cupons_naoenviados";

        /// <summary>
        /// Retorna o código do processamento utilizado na base central através do nome da Constante de controle desse processamento
        /// </summary>
        /// <param name="nomeConstanteControle"></param>
        /// <returns></returns>
        public int IdProcessamentoMonitor(String nomeConstanteControle)
        {
            // Matches the constant's member name, not its value: pass "CUPONS", not
            // "mercafacil_controle_cupons". nameof keeps the cases in step if a constant is
            // renamed.
            switch (nomeConstanteControle)
            {
                //Mercafacil
                case nameof(CONTROLES.OPERADORES):
                    // These codes identify processes in the central database, so each must stay
                    // paired with its constant.
                    return 90;
                case nameof(CONTROLES.PRODUTOS):
                    return 89;
                case nameof(CONTROLES.CUPONS):
                    return 100;
                case nameof(CONTROLES.CANCELAMENTOS):
                    return 92;
                case nameof(CONTROLES.CUPONS_NAO_ENVIADOS):
                    return 113;
            }
            // Any other name, null included, throws rather than returning a default code.
            throw new System.NotImplementedException();
        }
    }
}
