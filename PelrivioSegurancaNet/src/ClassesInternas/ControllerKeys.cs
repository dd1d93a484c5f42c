using Pelrivio.Seguranca.Net.Classes;

namespace Pelrivio.Seguranca.Net.ClassesInternas
{
    internal class ControllerKeys
    {
        /// <summary>
        /// Credenciais de cada aplicação. As chaves próprias de cada aplicação não acompanham o
        /// sistema: todas usam a conta configurada no VelriVel.ini (dbuser/dbpassword).
        /// </summary>
        public static mKeys RecuperaKeysApp(Enums.Aplicacao aplicacao_)
        {
            return new mKeys { Usuario = ControllerRepositorio.Ini.UsuarioADM, Senha = ControllerRepositorio.Ini.SenhaADM };
        }
    }
}
