/*
 * File recreation kinds: XML, RV or TF, with 0 undefined.
 */
namespace EvneNex.Model
{
    public enum tipoRecriarArquivo
    {
        Indefinido = 0,
        XML = 1,
        RV = 2,
        TF = 3
    }
}
