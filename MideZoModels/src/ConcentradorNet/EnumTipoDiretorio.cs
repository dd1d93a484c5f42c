/*
 * Three directory kinds, including a Null marker set to -1.
 */
namespace MideZo.Models.ConcentradorNet
{
    public enum EnumTipoDiretorio
    {
        /// <summary>
        /// default(EnumTipoDiretorio) is 0, so an unset property reads as Recepcao, not Null.
        /// </summary>
        Null = -1,
        Recepcao = 0,
        Transmissao = 1
    }
}
