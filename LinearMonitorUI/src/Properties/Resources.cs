using System.Drawing;

namespace LinearMonitorUI.Properties
{
    /// <summary>
    /// Imagens das telas do Linear Monitor. Os arquivos originais não estão no repositório: cada
    /// imagem é um espaço em branco do tamanho de um ícone (placeholder).
    /// </summary>
    internal static class Resources
    {
        private static Bitmap Imagem(int largura = 16, int altura = 16) => new Bitmap(largura, altura);

        internal static Bitmap Green_Button_WSLineararqs => Imagem();
        internal static Bitmap Red_Button_WSLineararqs => Imagem();
        internal static Bitmap certo => Imagem(32, 32);
        internal static Bitmap erro => Imagem(32, 32);
        internal static Bitmap warning2 => Imagem(32, 32);
        internal static Bitmap copiar2 => Imagem();
        internal static Bitmap refresh => Imagem();
        internal static Bitmap engrenagem => Imagem(32, 32);
        internal static Bitmap engrenagem_gif => Imagem(32, 32);
        internal static Bitmap LogoWhite => Imagem(128, 48);
        internal static Bitmap add_male_user => Imagem();
        internal static Bitmap remove_male_user => Imagem();
        internal static Bitmap windows_firewall_png_image_7195 => Imagem(32, 32);
        internal static Bitmap png_internet_cloud_cloud_icon_image_12858_1280 => Imagem(32, 32);
    }
}
