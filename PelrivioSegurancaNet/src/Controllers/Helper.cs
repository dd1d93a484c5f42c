using Pelrivio.Seguranca.Net.ClassesInternas;

namespace Pelrivio.Seguranca.Net.Controllers
{
    /// <summary> Acesso público às rotinas de banco da biblioteca. </summary>
    public class Helper
    {
        public bool TestarConexaoporParametro(string servidor_, string nomeBanco_, string porta_, bool linearCloud_, bool bBeltaroOs_ = false)
            => ControllerHelper.TestarConexaoporParametro(servidor_, nomeBanco_, porta_, linearCloud_, bBeltaroOs_);

        public void CriarUsuariosPadrao() => ControllerHelper.CriarUsuariosPadrao((int)Enums.Aplicacao.Null);

        public bool ExisteUsuario(string usuario_, string host_ = null) => ControllerHelper.ExisteUsuario(usuario_, host_);
    }
}
