/*
 * Declares an internal class with only an empty parameterless constructor.
 */
using CydeRo.Model;

namespace CydeRo
{
    class clsDotNetVersion
    {
        public clsDotNetVersion()
        {

        }
    }
}
