/*
 * Carries an Id and a check that walks the characters of the argument's string form and returns
 * true.
 */
using System.Linq;
using EvneNex.DB;

namespace EvneNex.Model
{
    public class clsFuncoesPainel
    {
        public long Id { get; set; }

        public bool ProcessarNumeracoesInutilizadas(object lista_)
        {
            foreach (var item in lista_.ToString().ToList())
            {
            }
            return true;
        }
    }
}
