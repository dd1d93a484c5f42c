using System;
using System.IO;
using Pelrivio.Seguranca.Net.Classes;

namespace Pelrivio.Seguranca.Net.ClassesInternas
{
    /// <summary>
    /// Configuração carregada do VelriVel.ini ([Settings]) e compartilhada pelo processo.
    /// </summary>
    public class ControllerRepositorio
    {
        private static ControllerRepositorio _ini;
        private static int _versaoMysql;
        private string _usuarioADM;
        private string _senhaADM;

        public static ControllerRepositorio Ini
        {
            get => _ini ?? (_ini = new ControllerRepositorio());
            set => _ini = value;
        }

        public string NomeArquivoIni { get; set; } = @"VelriVel.ini";
        public string AppPath { get; set; } = string.Empty;
        public string RepositorioDLL { get; set; } = string.Empty;
        public string Servidor { get; set; } = string.Empty;
        public string NomeBanco { get; set; } = string.Empty;
        public string PortaBanco { get; set; } = "3306";
        public string NomeBancoRepositorio { get; set; } = "mysql";
        public string Engine { get; set; } = "myisam";
        public string CaminhoRel { get; set; } = string.Empty;
        public string CaminhoMonitor { get; set; } = string.Empty;
        public string CaminhoPainelWs { get; set; } = string.Empty;
        public bool PelrivioCloud { get; set; }
        public bool PelrivioOS { get; set; }
        public bool BDesenv { get; set; }
        public bool BValidacao { get; set; }

        /// <summary> Mesmo valor que PelrivioCloud (nome usado pelos módulos do sistema). </summary>
        public bool LinearCloud { get => PelrivioCloud; set => PelrivioCloud = value; }

        /// <summary> Mesmo valor que PelrivioOS. </summary>
        public bool LinearOS { get => PelrivioOS; set => PelrivioOS = value; }

        /// <summary>
        /// Conta de administração do banco: chaves dbuser/dbpassword de [Settings] do VelriVel.ini.
        /// </summary>
        public string UsuarioADM
        {
            get { if (_usuarioADM == null) CarregaContaADM(); return _usuarioADM; }
            set => _usuarioADM = value;
        }

        public string SenhaADM
        {
            get { if (_senhaADM == null) CarregaContaADM(); return _senhaADM; }
            set => _senhaADM = value;
        }

        private void CarregaContaADM()
        {
            var arquivo = ControllerFuncoes.AjustaPath(AppPath) + NomeArquivoIni;
            if (string.IsNullOrEmpty(AppPath) || !File.Exists(arquivo)) return;

            var ini = new IntRecuperaIni(arquivo);
            _usuarioADM = ini.Read("dbuser", "Settings");
            _senhaADM = ini.Read("dbpassword", "Settings");
        }

        /// <summary>
        /// Reinicia os valores lidos do ini para uma nova carga.
        /// </summary>
        public void InstanciaProjeto()
        {
            _usuarioADM = null;
            _senhaADM = null;
        }

        /// <summary>
        /// Versão principal do servidor MySQL (8 usa a sintaxe de usuários do MySQL 8).
        /// </summary>
        public static int VersaoMysql
        {
            get
            {
                if (_versaoMysql == 0)
                {
                    var versao = ControllerHelper.RecuperaVariavelMySQL("version");
                    int.TryParse(versao.Split('.')[0], out _versaoMysql);
                }
                return _versaoMysql;
            }
        }

        public static mKeys RecuperaDadosADM(bool linearCloud_, bool bBeltaroOs_ = false)
        {
            return new mKeys { Usuario = Ini.UsuarioADM, Senha = Ini.SenhaADM };
        }
    }
}
