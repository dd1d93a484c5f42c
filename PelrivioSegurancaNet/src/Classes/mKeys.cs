namespace Pelrivio.Seguranca.Net.Classes
{
    /// <summary> Usuário e senha de acesso ao MySQL de uma aplicação. </summary>
    public class mKeys
    {
        public string Usuario { get; set; }
        public string Senha { get; set; }
    }
}
