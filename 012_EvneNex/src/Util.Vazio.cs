namespace EvneNex
{
    public static partial class Util
    {
    }
}
