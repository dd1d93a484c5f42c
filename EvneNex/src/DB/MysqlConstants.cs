/*
 * Holds MySQL error code constants used to recognise duplicate-entry failures.
 */
using System;

namespace EvneNex.DB
{
    public class MysqlConstants
    {
        public const Int32 NativeErrorChaveDuplicada = 1062;
        public const String SqlStatesEntradaDuplicada = "23000";
    }
}
