/*
 * Declares integer-backed enums nested in the ConfiguradorProcessamentos form, giving names to
 * fixed numeric values.
 */
namespace LinearMonitorUI
{
    public partial class ConfiguradorProcessamentos : System.Windows.Forms.Form
    {
        /// <summary>
        /// ColGridInfo and ColGridWsLinear share values Atributo 0 and Valor 1 but remain distinct
        /// types, so mixing them needs a cast.
        /// </summary>
        private enum ColGridInfo : int
        {
            Atributo = 0,
            Valor = 1
        }
        private enum ColGridProc : int
        {
            Codigo = 0,
            Descricao = 1,
            Data = 2
        }
        private enum ColGridUsuarioWsLinear : int
        {
            Login = 0,
            Senha = 1
        }
        private enum ColGridWsLinear : int
        {
            Atributo = 0,
            Valor = 1
        }
        /// <summary>
        /// Starts at 1, so the default value 0 matches no member.
        /// </summary>
        private enum MaquinaEstadosPermissao : int
        {
            Inicio = 1,
            Alteracao = 2
        }
        private enum SelTabsGeral : int
        {
            AtivacaoServidor = 0,
            LinearMonitor = 1,
            WSLinear = 2
        }
        private enum SelTabsLinearMonitor : int
        {
            Config = 0,
            Detalhes = 1,
            Proc = 2
        }
        private enum SelTabsWSLinear : int
        {
            Configuracoes = 0,
            LogServidor = 1
        }
        /// <summary>
        /// Also starts at 1, so a zero-initialized value has no name.
        /// </summary>
        private enum TpUsuario : int
        {
            SistemaLocal = 1,
            Administrador = 2
        }
        /// <summary>
        /// The only public enum here, so code outside the class can name it.
        /// </summary>
        public enum enuCboSelecao : int
        {
            DiasAtual = 0,
            Tres_Dias = 1,
            Sete_Dias = 2
        }
    }
}
