using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using QRCoder;

namespace CyteDor
{
    public enum TipoLog
    {
        CyteDor,
        Integracao,
        Erro,
        Xml
    }

    /// <summary>
    /// Base of the till-side consumers that reach the core services.
    /// </summary>
    public class DependencyConfigurador
    {
    }

    public static class Util
    {
        /// <summary>
        /// Appends a line to Logs\CyteDor-yyyyMMdd.log (TipoLog names the file) beside the program.
        /// </summary>
        public static void CriarLog(string mensagem, string classe, string metodo, TipoLog TipoLog = TipoLog.CyteDor)
        {
            try
            {
                var pasta = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs");
                Directory.CreateDirectory(pasta);
                var arquivo = Path.Combine(pasta, $"{TipoLog}-{DateTime.Now:yyyyMMdd}.log");
                File.AppendAllText(arquivo, $"{DateTime.Now:dd/MM/yyyy HH:mm:ss} [{classe}.{metodo}] {mensagem}{Environment.NewLine}");
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// The till's form of the call (VelleTo): the flags are the till's log options and the
        /// line goes to the file of tipoLog.
        /// </summary>
        public static void CriarLog(string mensagem, string classe, string metodo, bool principal, bool trataErro, bool rejeicao, bool logSG, TipoLog tipoLog, bool logServidor = false)
        {
            CriarLog(mensagem, classe, metodo, tipoLog);
        }

        /// <summary>
        /// Writes the QR code of strQRCode to a PNG (its path goes back in pathFileQrCode) and, when
        /// mostrar is set, shows it until the operator presses teclaEntra (true) or teclaSair (false).
        /// </summary>
        public static bool ExibirQRCode(string idPedido, string strQRCode, object owner, object titulo, ref string pathFileQrCode, int teclaEntra, int teclaSair, bool mostrar = true)
        {
            using (var gerador = new QRCodeGenerator())
            using (var dados = gerador.CreateQrCode(strQRCode, QRCodeGenerator.ECCLevel.M))
            {
                var png = new PngByteQRCode(dados).GetGraphic(6);
                pathFileQrCode = Path.Combine(Path.GetTempPath(), $"qrcode_{idPedido}.png");
                File.WriteAllBytes(pathFileQrCode, png);
                if (!mostrar) return true;
                using (var ms = new MemoryStream(png))
                using (var imagem = Image.FromStream(ms))
                using (var frm = new Form { Text = titulo as string ?? $"Pedido {idPedido}", KeyPreview = true, StartPosition = FormStartPosition.CenterScreen, ClientSize = imagem.Size })
                {
                    frm.Controls.Add(new PictureBox { Image = imagem, Dock = DockStyle.Fill, SizeMode = PictureBoxSizeMode.CenterImage });
                    frm.KeyDown += (s, e) =>
                    {
                        if ((int)e.KeyCode == teclaEntra) frm.DialogResult = DialogResult.OK;
                        else if ((int)e.KeyCode == teclaSair) frm.DialogResult = DialogResult.Cancel;
                    };
                    return frm.ShowDialog(owner as IWin32Window) == DialogResult.OK;
                }
            }
        }
    }
}
