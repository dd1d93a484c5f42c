/*
 * Marks a property or field that BaseInjectorController must leave uninjected.
 */
using System;
using System.Linq;

namespace RenveLio.Web.DependencyInjection
{
    [AttributeUsage(AttributeTargets.All, AllowMultiple = true, Inherited = true)]
    public class NotDependencyAttribute : Attribute
    {
    }
}
