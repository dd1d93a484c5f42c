/*
 * Supplies Web API with every assembly currently loaded in the app domain, so controllers in them
 * are discovered.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Web.Http.Dispatcher;

namespace DorveTo
{
    public class DynamicAssemblyResolver : IAssembliesResolver
    {
        public ICollection<Assembly> GetAssemblies()
        {
            return AppDomain.CurrentDomain.GetAssemblies();
        }
    }
}
