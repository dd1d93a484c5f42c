/*
 * Integer constants naming date, time and date-time format kinds.
 */
using System.Windows.Forms;

namespace EvneNex
{
    public class DataFormato
    {
        public const int MysqlData = 0;

        public const int Hora = 1;

        public const int MysqlDataHora = 2;
    }
}
