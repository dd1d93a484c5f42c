/*
 * Acts as a single entry object that forwards to the repository configuration, the INI start and
 * validation helpers and the MySQL connection builder. It also hands out Helper and Funcoes
 * instances that it creates on first use and keeps for later reads.
 */
using Pelrivio.Seguranca.Net.ClassesInternas;
using Pelrivio.Seguranca.Net.Controllers;

namespace Pelrivio.Seguranca.Net
{
    public class Library
    {
        private Helper _helper;
        private Funcoes _funcoes;

        /// <summary>
        /// Each read goes back to the static ControllerRepositorio.Ini, so every Library instance
        /// reaches the same static member.
        /// </summary>
        public ControllerRepositorio Ini => ControllerRepositorio.Ini;


        public void StartVelriVelIni(string caminhoIni_) => Funcoes.StartVelriVelIni(caminhoIni_);
        public bool ValidaVelriVelIni(string caminhoIni_) => Funcoes.ValidaVelriVelIni(caminhoIni_);

        /// <summary>
        /// The default for aplicacao_ is -99, the same number as
        /// Enums.Aplicacao.InternoAdminLinear, passed as a plain int.
        /// </summary>
        public MySql.Data.MySqlClient.MySqlConnection InstanciaConexaoMySqlDataporParametro(string servidor_, string nomeBanco_, string portaBanco_, int aplicacao_ = -99, string usuario_ = null, string senha_ = null)
            => ControllerHelper.InstanciaConexaoMySqlDataporParametro(servidor_, nomeBanco_, portaBanco_, aplicacao_, usuario_, senha_);

        public Helper Helper
        {
            // Created on the first read and reused after that; assigning null makes the next read
            // create a fresh instance.
            get => _helper ?? (_helper = new Helper());
            set => _helper = value;
        }

        public Funcoes Funcoes
        {
            get => _funcoes ?? (_funcoes = new Funcoes());
            set => _funcoes = value;
        }
    }
}
