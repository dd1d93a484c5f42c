/*
 * Plain data holder carrying an institution string and two integer codes, Bandeira and
 * Autorizadora, with no behaviour.
 */
namespace MideZo.Model.Interno
{
    public class MLogTef
    {
        #region Propriedades

        public string Instituicao { get; set; }

        public int Bandeira { get; set; }

        public int Autorizadora { get; set; }

        #endregion Propriedades

        public MLogTef()
        {
        }
    }
}
