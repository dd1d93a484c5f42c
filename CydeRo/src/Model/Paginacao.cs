/*
 * Holds a page id with its start and end positions as settable integers.
 */
namespace CydeRo.Model
{
    public class Paginacao
    {
        public int idPage { get; set; }
        public int PosIni { get; set; }
        public int PosFim { get; set; }
    }
}
