using System;
using System.IO;
using System.Windows.Forms;
using Pelrivio.Seguranca.Net.ClassesInternas;

namespace Pelrivio.Seguranca.Net.Forms
{
    /// <summary>
    /// Cria ou ajusta o VelriVel.ini do diretório informado com as chaves de [Settings] que a
    /// validação exige.
    /// </summary>
    public class frmCriarArquivoIni : Form
    {
        private static readonly string[] Chaves = { "RepositorioDLL", "provider", "nomebanco", "porta", "dbuser", "dbpassword" };
        private readonly TextBox[] _campos = new TextBox[Chaves.Length];
        private readonly IntRecuperaIni _ini;

        public frmCriarArquivoIni(string diretorio_)
        {
            _ini = new IntRecuperaIni(ControllerFuncoes.AjustaPath(diretorio_) + "VelriVel.ini");
            Text = @"VelriVel.ini - " + diretorio_;
            Width = 420;
            Height = 60 + Chaves.Length * 30 + 50;
            FormBorderStyle = FormBorderStyle.FixedDialog;

            for (var i = 0; i < Chaves.Length; i++)
            {
                Controls.Add(new Label { Text = Chaves[i], Left = 10, Top = 15 + i * 30, Width = 110 });
                _campos[i] = new TextBox { Left = 130, Top = 12 + i * 30, Width = 260, Text = _ini.Read(Chaves[i], "Settings") };
                Controls.Add(_campos[i]);
            }

            var btnSalvar = new Button { Text = @"Salvar", Left = 310, Top = 15 + Chaves.Length * 30, Width = 80 };
            btnSalvar.Click += (s, e) =>
            {
                for (var i = 0; i < Chaves.Length; i++)
                    _ini.Write(Chaves[i], _campos[i].Text.Trim(), "Settings");
                Close();
            };
            Controls.Add(btnSalvar);
        }
    }
}
