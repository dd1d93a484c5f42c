/*
 * Authorization filter attribute, repeatable on classes and methods, adding nothing to its base.
 */
using System;
using System.Web;
using System.Web.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Filters;

namespace DorveTo.Seguranca
{
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Method, AllowMultiple = true)]
    public class Autenticacao : AuthorizationFilterAttribute
    {
    }
}
