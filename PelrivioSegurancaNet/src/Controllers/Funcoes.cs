using System;
using System.Reflection;
using Pelrivio.Seguranca.Net.ClassesInternas;

namespace Pelrivio.Seguranca.Net.Controllers
{
    /// <summary> Acesso público à validação do VelriVel.ini e ao log de erros. </summary>
    public class Funcoes
    {
        public bool ValidaVelriVelIni(string caminhoIni_) => ControllerFuncoes.ValidaVelriVelIni(caminhoIni_);

        public void StartVelriVelIni(string caminhoIni_) => ControllerFuncoes.StartVelriVelIni(caminhoIni_);

        public void Excecao(Exception ex_, MethodBase metodo_, string observacao_ = null) => ControllerLog.Excecao(ex_, metodo_, observacao_);
    }
}
