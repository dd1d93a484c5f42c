/*
 * Declares an empty public class whose constructor does nothing.
 */
using EvneNex;
using EvneNex.Model;
using EvneNex.DB;

namespace DorveTo.Model
{
    public class Param_ProcPend
    {
        public Param_ProcPend()
        {

        }       
    }
}
