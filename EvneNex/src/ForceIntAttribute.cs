using System;

namespace EvneNex
{
    // CLASSES TAGS PARA RECUPERAR TYPO CLASS MAPEADA DO DB
    public class ForceIntAttribute : Attribute
    {
    }
}
