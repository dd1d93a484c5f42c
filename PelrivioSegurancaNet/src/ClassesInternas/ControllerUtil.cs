using static Pelrivio.Seguranca.Net.Enums;

namespace Pelrivio.Seguranca.Net.ClassesInternas
{
    internal class ControllerUtil
    {
        public static string RecuperaNomeBancoCorrente(BancoConexao bancoConexao_)
        {
            switch (bancoConexao_)
            {
                case BancoConexao.velrivel:
                    return ControllerRepositorio.Ini.NomeBanco.ToLower();
                case BancoConexao.repositorio:
                    return ControllerRepositorio.Ini.NomeBancoRepositorio.ToLower();
                default:
                    return "mysql";
            }
        }

        /// <summary> Corta o texto no tamanho do campo; nulo vira vazio. </summary>
        public static string AjustaCampo(string valor_, int tamanho_)
        {
            if (string.IsNullOrEmpty(valor_)) return string.Empty;
            return valor_.Length > tamanho_ ? valor_.Substring(0, tamanho_) : valor_;
        }

        /// <summary> Erros em que o servidor recusou o acesso ou não foi encontrado. </summary>
        public static bool ErroAcessoBancoDados(string mensagem_)
        {
            return ControllerFuncoes.ExisteTextoString(mensagem_, "Access denied") ||
                   ControllerFuncoes.ExisteTextoString(mensagem_, "Unknown database") ||
                   ControllerFuncoes.ExisteTextoString(mensagem_, "Unable to connect");
        }
    }
}
