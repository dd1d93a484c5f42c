/*
 * Declares an empty marker attribute that carries no data and whose only meaning lies in being
 * present.
 */
using System;

namespace EvneNex.Attributes
{
    public class IgnoreOnSearchAttribute : Attribute
    {

    }
}
