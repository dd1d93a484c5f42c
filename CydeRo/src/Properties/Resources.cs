using System.Drawing;

namespace CydeRo.Properties
{
    /// <summary>
    /// Imagens do painel. Os arquivos originais não estão no repositório: cada imagem é um
    /// espaço em branco do tamanho de um ícone (placeholder).
    /// </summary>
    internal static class Resources
    {
        private static Bitmap Imagem(int largura = 16, int altura = 16) => new Bitmap(largura, altura);

        internal static Bitmap Green_Button_WSLineararqs => Imagem();
        internal static Bitmap Red_Button_WSLineararqs => Imagem();
        internal static Bitmap ICOONCloud16x16 => Imagem();
        internal static Bitmap ICO_NOCLoud16x16 => Imagem();
        internal static Bitmap cloud_error_X16 => Imagem();
        internal static Bitmap cloud_waiting_l9X_icon => Imagem();
        internal static Bitmap _unchecked => Imagem();
        internal static Bitmap checkrx => Imagem();
        internal static Bitmap checkbox_uncheck_10645201 => Imagem();
        internal static Bitmap nocloud => Imagem();
        internal static Bitmap warning2 => Imagem();
        internal static Bitmap lupa_2_ui0_icon => Imagem();
        internal static Bitmap xml => Imagem();
        internal static Bitmap refresh => Imagem();
    }
}
