// Stand-in for Owin.dll (package Owin): the application builder interface that OWIN startup
// classes receive. Written from the callers in DorveTo.
using System;
using System.Collections.Generic;

namespace Owin
{
    public interface IAppBuilder
    {
        IDictionary<string, object> Properties { get; }

        /// <summary>Adds a middleware: a Type built with (next, args...) and called by Invoke(environment), or a Func&lt;AppFunc, AppFunc&gt;.</summary>
        IAppBuilder Use(object middleware, params object[] args);

        /// <summary>Chains the middlewares added so far into one application delegate.</summary>
        object Build(Type returnType);

        IAppBuilder New();
    }
}
